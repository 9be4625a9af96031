' Sends one document through an external command-line tool and records the result. SaljiRacun
' builds the outgoing XML, using a general-document envelope when there are no extra attachments
' and an invoice envelope otherwise. Both builders embed files as Base64 through DajAttachmentXML,
' DajMimeType and DajFileBas64. NapraviXmlRacun writes the XML to invoice.xml in a temp folder
' under My Documents, the tool runs with settings from the ERacuni object and is waited on, and
' its response.xml in the same folder is parsed. On success DodajRedakRacun inserts a row into the
' SQLite ERacuni table, copies it into the ERacuni object's table and flags the matching local row
' as sent. The last XML, response and electronic ID live in fields, so calls on one instance must
' not overlap.
Imports System.Data.SQLite
Imports System.Xml
Imports System.ComponentModel
Imports System.IO.Path
Imports System.IO.Directory
Imports System.IO
Imports System.Text
''' <summary>
''' The constructor takes the ERacuni object, which supplies the tool settings and the table that
''' receives copies of stored rows, and the SQLite connection string that DodajRedakRacun opens on
''' each insert.
''' </summary>
Public Class ERacuniSlanjeRacuna

    ''' <summary>
    ''' Holds the XML built by the last SaljiRacun call; it is reset to empty at the start of each
    ''' call, and writing and sending go ahead only when it is non-empty.
    ''' </summary>
    Private strXml As String   'xml za slanje dokumenata

    ''' <summary>
    ''' Created empty by InicijalizirajTablice and exposed through TablicaDokumenti; DodajRedakRacun
    ''' finds a row here by RBR and sets its POSLANO.
    ''' </summary>
    Private _TablicaDokumenti As DataTable      'tablica u kojoj spremamo račun za slanje
    ''' <summary>
    ''' Supplies the user name, password, software ID and tool path for the command line, and its
    ''' TablicaDokumenti gets a copy of each stored row; DodajRedakRacun skips that copy when this
    ''' is Nothing.
    ''' </summary>
    Private eRacunBaza As ERacuni   'objekt baze računa
    Private _ConnString As String   'connection string objekta baze racuna
    ''' <summary>
    ''' Kept after SaljiRacun returns, so the last parsed response stays readable until the next
    ''' send that finds a response file.
    ''' </summary>
    Private xmlOdgovor As XmlDocument   'dokument response.xml
    ''' <summary>
    ''' Set only from a response whose Error text is empty, and set before the database insert, so
    ''' it can hold an ID even when SaljiRacun then returns False.
    ''' </summary>
    Private _TrenutniElectronicID As String         'id trenutnog poslanog dokumenta

    ''' <summary>
    ''' Reads and writes the same field that the constructor fills and DodajRedakRacun opens.
    ''' </summary>
    Private Property COnnString() As String     'connection string baze eracuna
        Get
            Return _ConnString
        End Get
        Set(ByVal value As String)
            _ConnString = value
        End Set
    End Property

    ''' <summary>
    ''' DodajRedakRacun marks rows in whatever table is assigned here, so a replacement table must
    ''' keep the RBR and POSLANO columns.
    ''' </summary>
    Public Property TablicaDokumenti() As DataTable       'property tablice dokumenata
        Get
            Return _TablicaDokumenti
        End Get
        Set(ByVal value As DataTable)
            _TablicaDokumenti = value
        End Set
    End Property

    ''' <summary>
    ''' Lets callers read the server-side ID after SaljiRacun; the next send clears it again.
    ''' </summary>
    Public Property TrenutniElectronicID() As String       'id trenutnog poslanog dokumenta
        Get
            Return _TrenutniElectronicID
        End Get
        Set(ByVal value As String)
            _TrenutniElectronicID = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the empty schema for the rows waiting to be sent. Every column except POSLANO and RBR
    ''' accepts DBNull.
    ''' </summary>
    Private Sub InicijalizirajTablice()

        _TablicaDokumenti = New DataTable("Dokumenti")

        With _TablicaDokumenti.Columns
            .Add(New DataColumn("IDDokument", GetType(Int32)))
            .Add(New DataColumn("NAZIV_SENDER", GetType(String)))
            .Add(New DataColumn("OIB_SENDER", GetType(String)))
            .Add(New DataColumn("MAIL_SENDER", GetType(String)))
            .Add(New DataColumn("NAZIV_PRIMATELJ", GetType(String)))
            .Add(New DataColumn("OIB_PRIMATELJ", GetType(String)))
            .Add(New DataColumn("MAIL_PRIMATELJ", GetType(String)))
            .Add(New DataColumn("BROJ_RACUNA", GetType(String)))
            .Add(New DataColumn("DATUM_RACUNA", GetType(String)))
            .Add(New DataColumn("VRIJEME_RACUNA", GetType(String)))
            .Add(New DataColumn("FILE_NAME", GetType(String)))
            .Add(New DataColumn("FULL_FILE_NAME", GetType(String)))
            .Add(New DataColumn("ElectronicID", GetType(String)))
            .Add(New DataColumn("Privitci", GetType(String)))
            ' POSLANO starts at 0 for each new row and DodajRedakRacun sets it to 1 after a stored
            ' send; because nulls are refused, the flag is never DBNull.
            .Add(New DataColumn("POSLANO", GetType(Integer)))
            .Item("POSLANO").AllowDBNull = False
            .Item("POSLANO").DefaultValue = 0

            ' RBR uses the default seed 0 and step 1, so the first three rows added get 0, 1 and
            ' 2; callers pass this value back as rbrRedak to say which row to flag.
            .Add(New DataColumn("RBR", GetType(Integer)))
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False
        End With

    End Sub

    ''' <summary>
    ''' Order here does not matter: InicijalizirajTablice touches only the local table, and the
    ''' stored object and connection string are first used when SaljiRacun runs.
    ''' </summary>
    Public Sub New(ByVal m_eRacuniBAza As ERacuni, ByVal m_conn_string As String)

        _TrenutniElectronicID = String.Empty

        InicijalizirajTablice()
        eRacunBaza = m_eRacuniBAza
        _ConnString = m_conn_string

    End Sub

    ''' <summary>
    ''' Vraća Ms-dos mimeCode za pojedini tip dokumenta 
    ''' </summary>
    ''' <param name="file_extension">Ekstenzija dokumenta</param>
    Private Function DajMimeType(ByVal file_extension As String) As String

        ' Returns an attribute fragment, not a bare MIME type: the quoted mimeCode attribute plus
        ' a trailing space, so DajAttachmentXML can append the filename attribute directly.
        ' Example: ".pdf" gives mimeCode="application/pdf" followed by a space.
        Dim strTemp As String = String.Empty

        ' Matching is case-sensitive, so DajAttachmentXML lowercases the extension first; an empty
        ' extension, as for a file with no dot, falls to Case Else.
        Select Case file_extension
            Case ".au"
                strTemp &= "mimeCode=""audio/basic"" "
            Case ".avi"
                strTemp &= "mimeCode=""video/avi"" "
            Case ".bmp"
                strTemp &= "mimeCode=""image/bmp"" "
            Case ".bz2"
                strTemp &= "mimeCode=""application/x-bzip2"" "
            Case ".css"
                strTemp &= "mimeCode=""text/css"" "
            Case ".dtd"
                strTemp &= "mimeCode=""application/xml-dtd"" "
            Case ".doc"
                strTemp &= "mimeCode=""application/msword"" "
            Case ".docx"
                strTemp &= "mimeCode=""application/vnd.openxmlformats-officedocument.wordprocessingml.document"" "
            Case ".dotx"
                strTemp &= "mimeCode=""application/vnd.openxmlformats-officedocument.wordprocessingml.template"" "
            Case ".es"
                strTemp &= "mimeCode=""application/ecmascript"" "
            Case ".exe"
                strTemp &= "mimeCode=""application/octet-stream"" "
            Case ".gif"
                strTemp &= "mimeCode=""image/gif"" "
            Case ".gz"
                strTemp &= "mimeCode=""application/x-gzip"" "
            Case ".hqx"
                strTemp &= "mimeCode=""application/mac-binhex40"" "
            Case ".html"
                strTemp &= "mimeCode=""text/html"" "
            Case ".jar"
                strTemp &= "mimeCode=""application/java-archive"" "
            Case ".jpg", ".jpeg"
                strTemp &= "mimeCode=""image/jpeg"" "
            Case ".js"
                strTemp &= "mimeCode=""application/x-javascript"" "
            Case ".midi"
                strTemp &= "mimeCode=""audio/x-midi"" "
            Case ".mp3"
                strTemp &= "mimeCode=""audio/mpeg"" "
            Case ".mpeg"
                strTemp &= "mimeCode=""video/mpeg"" "
            Case ".ogg"
                strTemp &= "mimeCode=""application/ogg"" "
            Case ".pdf"
                strTemp &= "mimeCode=""application/pdf"" "
            Case ".pl"
                strTemp &= "mimeCode=""application/x-perl"" "
            Case ".png", ".x-png"
                strTemp &= "mimeCode=""image/png"" "
            Case ".potx"
                strTemp &= "mimeCode=""application/vnd.openxmlformats-officedocument.presentationml.template"" "
            Case ".ppsx"
                strTemp &= "mimeCode=""application/vnd.openxmlformats-officedocument.presentationml.slideshow"" "
            Case ".ppt"
                strTemp &= "mimeCode=""application/vnd.ms-powerpointtd"" "
            Case ".pptx"
                strTemp &= "mimeCode=""application/vnd.openxmlformats-officedocument.presentationml.presentation"" "
            Case ".ps"
                strTemp &= "mimeCode=""application/postscript"" "
            Case ".qt"
                strTemp &= "mimeCode=""video/quicktime"" "
            Case ".ra", ".ram"
                strTemp &= "mimeCode=""audio/x-pn-realaudio"" "
            Case ".rdf"
                strTemp &= "mimeCode=""application/rdf"" "
            Case ".rtf"
                strTemp &= "mimeCode=""application/rtf"" "
            Case ".sgml"
                strTemp &= "mimeCode=""text/sgml"" "
            Case ".sit"
                strTemp &= "mimeCode=""application/x-stuffit"" "
            Case ".sldx"
                strTemp &= "mimeCode=""application/vnd.openxmlformats-officedocument.presentationml.slide"" "
            Case ".svg"
                strTemp &= "mimeCode=""image/svg+xml"" "
            Case ".swf"
                strTemp &= "mimeCode=""application/x-shockwave-flash"" "
            Case ".tar.gz"
                strTemp &= "mimeCode=""application/x-tar"" "
            Case ".tgz"
                strTemp &= "mimeCode=""application/x-tar"" "
            Case ".tiff"
                strTemp &= "mimeCode=""image/tiff"" "
            Case ".tsv"
                strTemp &= "mimeCode=""text/tab-separated-values"" "
            Case ".txt"
                strTemp &= "mimeCode=""text/plain"" "
            Case ".wav"
                strTemp &= "mimeCode=""audio/wav"" "
            Case ".xlam"
                strTemp &= "mimeCode=""application/vnd.ms-excel.addin.macroEnabled.12"" "
            Case ".xls", ".xlsb"
                strTemp &= "mimeCode=""application/vnd.ms-excel"" "
            Case ".xlsx"
                strTemp &= "mimeCode=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"" "
            Case ".xltx"
                strTemp &= "mimeCode=""application/vnd.openxmlformats-officedocument.spreadsheetml.template"" "
            Case ".xml"
                strTemp &= "mimeCode=""application/xml"" "
            Case ".zip"
                strTemp &= "mimeCode=""application/zip"" "
            ' Any extension not listed above, such as ".htm" or ".jpe", gets the generic binary
            ' type.
            Case Else
                strTemp &= "mimeCode=""application/octet-stream"" "
        End Select

        ' Exactly one branch runs, so the result always holds a single mimeCode attribute and is
        ' never empty.
        Return strTemp
    End Function

    ''' <summary>
    ''' Funkcija šalje xml dokument na slanje i stvara novi red u tablici ERacuni
    ''' </summary>
    Public Function SaljiRacun(ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, _
                               ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, _
                               ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, _
                               ByVal FULL_FILE_NAME As String, ByVal _Privitci As String, ByVal IDDokument As Integer, ByVal rbrRedak As Integer, ByVal vrsta As Integer) As Boolean

        'string za poruku korisniku ukoliko nešto pođe po zlu
        Dim strKorisnickaPoruka As String = "Došlo je do greške kod slanja dokumenta !"

        'dohvati xml string koju ćemo poslati           generira xml sa svim privitcima
        strXml = String.Empty

        'ocisti trenutni electronic id
        _TrenutniElectronicID = String.Empty

        ' Any exception from here on ends in the message box below, including a Nothing _Privitci
        ' failing on .Length. The function result then stays at its default False, because it is
        ' assigned only on success.
        Try

            'ako nema priviteka onda generiraj klasični xml sa General dokumentom
            If _Privitci.Length = 0 Then
                ' With no extra attachments, the main file alone goes out in a general-document
                ' envelope.
                strXml = DajXmlRacunGeneralDocument(NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, _
                                                    MAIL_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, FULL_FILE_NAME, _Privitci)
            Else
                ' Otherwise the invoice envelope carries the main file followed by one attachment
                ' per semicolon-separated entry in _Privitci.
                strXml = DajXmlRacunInvoice(NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, _
                                            MAIL_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, FULL_FILE_NAME, _Privitci)
            End If

            ' When the XML is empty, nothing is written or sent and the function returns False
            ' without a message.
            If strXml.Length > 0 Then

                'izbriši stari odgovor kako se ne bi pročitao kao odgovor na ovo slanje
                If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\response.xml") Then
                    ' Deleting first means the later File.Exists check can only see a response
                    ' written by this run; if writing invoice.xml fails, the tool is not started
                    ' and that check throws the no-response error.
                    File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\response.xml")
                End If

                'napravi xml
                If NapraviXmlRacun(strXml, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\invoice.xml") Then

                    'tu sad samo napiši proces i execute prema exe-u
                    Dim _eRacuniComm As New Process
                    ' The two paths are wrapped in quotes so that a My Documents path with spaces
                    ' stays one argument; the user name, password, OIB and software ID go in
                    ' unquoted.
                    With _eRacuniComm.StartInfo

                        '-------------------------------------- Kreiranje parametara -----------------------
                        'Slanje xml-a u eRačuni
                        Dim strParamsXmlInvoice As String = "-method send "

                        'dodaj user name
                        strParamsXmlInvoice &= "-id " & eRacunBaza.eUserName & " "

                        'dodaj password
                        strParamsXmlInvoice &= "-pass " & eRacunBaza.ePassword & " "

                        'dodaj OIB od softwarea
                        strParamsXmlInvoice &= "-oib " & OIB_SENDER & " "

                        'softwareid setiraj ovdje, ne treba nastimavati u korisničkim postavkama
                        strParamsXmlInvoice &= "-softwareid  " & eRacunBaza.eSoftwareID & " "

                        'apsolutni path xml-a
                        strParamsXmlInvoice &= "-filename  """ & Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\invoice.xml" & """ "

                        'apsolutni path of output dirctory
                        strParamsXmlInvoice &= "-outputdir """ & Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP" & """ "

                        ' The window is hidden, and the Do loop below polls HasExited without
                        ' pausing, blocking the calling thread until the tool exits, so
                        ' response.xml is read only after the tool has finished.
                        .WindowStyle = ProcessWindowStyle.Hidden
                        .Arguments = strParamsXmlInvoice
                        .FileName = eRacunBaza.eRacuniExePath
                        ' With shell execute, the tool's console output is not captured; only the
                        ' response file it writes into the -outputdir folder is read.
                        .UseShellExecute = True
                    End With

                    'pokreni proces
                    _eRacuniComm.Start()

                    'pričekaj da se proces završi u npt-u
                    Do
                    Loop Until _eRacuniComm.HasExited

                End If

                'procitaj odgovor sa apija i ako je sve u redu azuriraj sql
                If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\response.xml") Then

                    ' From here on, a failure is reported as a problem reading the server's
                    ' answer: a malformed file, a missing Error, Id or Date element, or Date text
                    ' that CDate cannot parse.
                    strKorisnickaPoruka = "Došlo je do greške kod čitanja odgovora dobivenog sa servera !"


                    'dohvati response.xml
                    xmlOdgovor = New XmlDocument
                    ' With no resolver, Load does not fetch external DTDs or entities referenced
                    ' by the response file.
                    xmlOdgovor.XmlResolver = Nothing
                    ' ChildNodes(1) is the document's second node, which is the root element when
                    ' the file starts with an XML declaration; Item looks up direct children by
                    ' name, and a missing child is Nothing, so reading its InnerText throws into
                    ' the Catch.
                    xmlOdgovor.Load(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\inFarkturiranje_TEMP\response.xml")

                    'ako nema greške u responsu
                    If xmlOdgovor.ChildNodes(1).Item("Error").InnerText.Length = 0 Then

                        'dohvati electronic id koji smo napravili na serveru
                        _TrenutniElectronicID = xmlOdgovor.ChildNodes(1).Item("Id").InnerText

                        'dodaj novi redak u tablicu ERacuni
                        SaljiRacun = DodajRedakRacun(vrsta, NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, _
                                                     MAIL_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, _
                                                     FULL_FILE_NAME, IDDokument, _TrenutniElectronicID, 10, CDate(xmlOdgovor.ChildNodes(1).Item("Date").InnerText), rbrRedak, _Privitci)

                    Else

                        'ukoliko ima greške na serveru
                        'napravi izuzetak i village...
                        Throw New Exception(xmlOdgovor.ChildNodes(1).Item("Error").InnerText)

                    End If

                Else

                    'napravi izuzetak i village...    ukoliko server ne odgovori
                    Throw New Exception("Server nije odgovorio !")

                End If

            End If

        Catch ex As Exception
            ' Shows the stage message chosen above plus the exception text; the error goes no
            ' further, so callers learn of a failure only through the False result.
            MsgBox(strKorisnickaPoruka & vbNewLine & "Opis greške :" & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Dodaje redak poslanog dokumenta u tablicu ERacuni
    ''' </summary>
    Private Function DodajRedakRacun(ByVal Vrsta As Integer, ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, _
                                     ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, _
                                     ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, _
                                     ByVal FULL_FILE_NAME As String, ByVal ID_Referenca_Dokument As Integer, ByVal ElectronicID As String, _
                                     ByVal StatusDokument As Integer, ByVal DatumObrade As Date, ByVal rbrRedak As Integer, ByVal _privitci As String) As Boolean

        ' Each call opens its own connection from the stored string; Using disposes it after
        ' Finally has closed it.
        Using con As New SQLiteConnection(_ConnString)

            Try
                con.Open()

                ' The INSERT and the SELECT run as one command on the same connection, so
                ' last_insert_rowid() gives the ID of the row just inserted and ExecuteScalar
                ' returns it. The time has no column of its own and is folded into DatumDokumenta.
                Dim ComDodajDokument As New SQLiteCommand("INSERT INTO ERacuni (IDDokument, VrstaDokumenta, " & _
                                                          "NazivSender, OIBSender, MailSender, NazivPrimatelj, " & _
                                                          "OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, " & _
                                                          "FileName, ElectronicID, StatusDokumenta, DatumObrade, Privitci) VALUES " & _
                                                          "(@IDDokument, @VrstaDokumenta, @NazivSender, @OIBSender, @MailSender, @NazivPrimatelj, @OIBPrimatelj, " & _
                                                          "@MailPrimatelj, @BrojDokumenta, @DatumDokumenta, @FileName, @ElectronicID, @StatusDokumenta, @DatumObrade,@Privitci);SELECT last_insert_rowid()", con)

                With ComDodajDokument.Parameters
                    .AddWithValue("@IDDokument", ID_Referenca_Dokument)
                    .AddWithValue("@VrstaDokumenta", Vrsta)
                    .AddWithValue("@NazivSender", NAZIV_SENDER)
                    .AddWithValue("@OIBSender", OIB_SENDER)
                    .AddWithValue("@MailSender", MAIL_SENDER)
                    .AddWithValue("@NazivPrimatelj", NAZIV_PRIMATELJ)
                    .AddWithValue("@OIBPrimatelj", OIB_PRIMATELJ)
                    .AddWithValue("@MailPrimatelj", MAIL_PRIMATELJ)
                    .AddWithValue("@BrojDokumenta", BROJ_RACUNA)
                    ' Date and time are joined with a space and parsed by CDate under the current
                    ' culture; text it cannot parse throws before anything is inserted.
                    .AddWithValue("@DatumDokumenta", CDate(DATUM_RACUNA & " " & VRIJEME_RACUNA))
                    ' Only the name part of the path is stored; a FULL_FILE_NAME ending in
                    ' \Racuni\R5.pdf stores R5.pdf.
                    .AddWithValue("@FileName", GetFileName(FULL_FILE_NAME))
                    .AddWithValue("@ElectronicID", ElectronicID)
                    .AddWithValue("@StatusDokumenta", StatusDokument)
                    .AddWithValue("@DatumObrade", DatumObrade)
                    .AddWithValue("@Privitci", _privitci)
                End With

                'spremi objekt za vraćanje rowid-a
                Dim objRowID As Object = ComDodajDokument.ExecuteScalar

                ' A Nothing or DBNull rowid means no ID came back, and the function returns False
                ' without touching either in-memory table.
                If (Not objRowID Is Nothing) AndAlso (Not objRowID.Equals(DBNull.Value)) Then


                    'ako je objekt eRacunBaza nešto drugo onda nemoj ništa dodavati
                    If Not (eRacunBaza Is Nothing) Then
                        'dodaj novi redak u tablicu
                        Dim NoviRedak As DataRow = eRacunBaza.TablicaDokumenti.NewRow

                        'dodaj vrijednosti u redak
                        NoviRedak("ID") = objRowID
                        ' The ERacuni table must have every column set here, including ID,
                        ' VrstaDokumenta, StatusDokumenta, DatumObrade and DatumDokumenta. A
                        ' missing one throws into the Catch after the database row is already
                        ' written, so the result is False while the row stays stored.
                        NoviRedak("IDDokument") = ID_Referenca_Dokument
                        NoviRedak("VrstaDokumenta") = Vrsta
                        NoviRedak("StatusDokumenta") = StatusDokument
                        NoviRedak("DatumObrade") = DatumObrade
                        NoviRedak("NAZIV_SENDER") = NAZIV_SENDER
                        NoviRedak("OIB_SENDER") = OIB_SENDER
                        NoviRedak("MAIL_SENDER") = MAIL_SENDER
                        NoviRedak("NAZIV_PRIMATELJ") = NAZIV_PRIMATELJ
                        NoviRedak("OIB_PRIMATELJ") = OIB_PRIMATELJ
                        NoviRedak("MAIL_PRIMATELJ") = MAIL_PRIMATELJ
                        NoviRedak("BROJ_RACUNA") = BROJ_RACUNA
                        NoviRedak("DATUM_RACUNA") = DATUM_RACUNA
                        NoviRedak("VRIJEME_RACUNA") = VRIJEME_RACUNA
                        NoviRedak("FILE_NAME") = GetFileName(FULL_FILE_NAME)
                        NoviRedak("ElectronicID") = ElectronicID
                        NoviRedak("DatumDokumenta") = CDate(DATUM_RACUNA & " " & VRIJEME_RACUNA)

                        'dodaj novi redak u tablicu
                        eRacunBaza.TablicaDokumenti.Rows.Add(NoviRedak)
                    End If


                    'moram izmjeniti vrijednost ovdje kako bih ukinuo select koji se pali kod promijene labjela
                    'sada pređi na staro
                    Dim rowReport As DataRow() = _TablicaDokumenti.Select("RBR = " & rbrRedak.ToString)

                    'ako ima tih redaka
                    If rowReport.Length = 1 Then

                        'staviti da je račun poslan kako bih spriječio opciju slanja
                        rowReport(0)("POSLANO") = 1

                    End If

                    ' True is returned whether or not rbrRedak was found. POSLANO is set only when
                    ' exactly one row has that RBR, so zero or duplicate matches leave every row
                    ' unchanged.
                    Return True

                Else

                    ' An INSERT that returns no rowid counts as failure, with no message shown.
                    Return False

                End If

            Catch ex As Exception
                ' Insert, parse and column errors are shown here and turned into False, which
                ' SaljiRacun passes on as its own result without a second message.
                MsgBox(ex.Message)
                Return False
            Finally

                ' Close runs on every path, including the Return statements above.
                con.Close()

            End Try

        End Using

    End Function

    ''' <summary>
    ''' Funkcija pretvara string sa xml-om u dokument na disku
    ''' </summary>
    Private Function NapraviXmlRacun(ByVal strxml As String, ByVal file_path As String) As Boolean

        ' Starts True and only the Catch clears it, so True means the whole string was written to
        ' disk.
        Dim objIsUspjesno As Boolean = True

        Try

            'ako file postoji prvo ga izbriši
            If File.Exists(file_path) Then
                ' FileMode.Create below would also truncate an existing file. The folder itself
                ' must already exist because nothing here creates it, and a missing folder ends in
                ' the message box and False.
                File.Delete(file_path)
            End If

            ' A StreamWriter over this stream writes UTF-8 without a byte order mark, matching the
            ' encoding declared in the XML header; closing the writer also closes this stream, so
            ' the tool can open the file afterwards.
            Dim myfilestream As FileStream = File.Open(file_path, FileMode.Create, FileAccess.Write)

            'napravi stream wrtier koji ćemo koristiti da napišemo xml na disku u file_path lokaciju
            Dim mystreamWriter As New StreamWriter(myfilestream)

            'zapiši xml na disk
            mystreamWriter.Write(strxml)

            'zatvori stream writer za file xml-a, anulira dijaognalni prozor za override-e
            mystreamWriter.Close()

        Catch ex As Exception
            ' The error text is shown here, so SaljiRacun only sees False and skips starting the
            ' tool.
            MsgBox(ex.Message)
            objIsUspjesno = False
        End Try


        Return objIsUspjesno

    End Function

    ''' <summary>
    ''' Vraća string vrijednosti  MIMECODE koji sadrži uz sebe i imefile staviti direktni base64 string fajla
    ''' </summary>
    Public Function DajXmlRacunGeneralDocument(ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, _
                                  ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, _
                                  ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, _
                                  ByVal FILE_NAME As String, ByVal _privitci As String) As String

        'generiraj xml
        Dim strXml As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine & _
                                         "<OutgoingDocumentsData xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://ubl.moj-eracun.hr/v1.2/xsd"">" & vbNewLine & _
                                         "  <Header xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">" & vbNewLine & _
                                         "    <Sender>" & vbNewLine & _
                                         "      <cbc:CompanyID>" & OIB_SENDER & "</cbc:CompanyID>" & vbNewLine & _
                                         "      <cbc:ElectronicMail>" & MAIL_SENDER & "</cbc:ElectronicMail>" & vbNewLine & _
                                         "    </Sender>" & vbNewLine & _
                                         "    <Recipient>" & vbNewLine & _
                                         "      <cbc:CompanyID>" & OIB_PRIMATELJ & "</cbc:CompanyID>" & vbNewLine & _
                                         "      <cbc:ElectronicMail>" & MAIL_PRIMATELJ & "</cbc:ElectronicMail>" & vbNewLine & _
                                         "    </Recipient>" & vbNewLine & _
                                         "    <DocumentWorkflow>" & vbNewLine & _
                                         "      <DocumentType>0</DocumentType>" & vbNewLine & _
                                         "      <SignDocument>2</SignDocument>" & vbNewLine & _
                                         "      <DocumentID>" & BROJ_RACUNA & "</DocumentID>" & vbNewLine & _
                                         "      <ResponseRequired>false</ResponseRequired>" & vbNewLine & _
                                         "    </DocumentWorkflow>" & vbNewLine & _
                                         "  </Header>" & vbNewLine & _
                                         "  <GeneralDocument>" & vbNewLine & _
                                         "  <GeneralDocumentEnvelope>" & vbNewLine & _
                                         DajAttachmentXML(NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, MAIL_PRIMATELJ, BROJ_RACUNA, _
                                            DATUM_RACUNA, VRIJEME_RACUNA, FILE_NAME, True) & vbNewLine & _
                                         "</GeneralDocumentEnvelope>" & vbNewLine & _
                                         "</GeneralDocument>" & vbNewLine & _
                                         "</OutgoingDocumentsData>"


        ' The result wraps one AttachedDocument, the main file with its full party block, inside
        ' the general-document envelope; a failure reading FILE_NAME throws out of DajFileBas64
        ' before anything is returned.
        DajXmlRacunGeneralDocument = strXml


    End Function


    ''' <summary>
    ''' Builds the invoice variant: a header naming sender and recipient, an invoice envelope that
    ''' holds only the two parties' company IDs, then the main file as an AttachedDocument with full
    ''' party data, followed by one AttachedDocument per entry in _privitci. The closing tags are
    ''' appended after the loop, so the string is complete only when the method returns normally.
    ''' </summary>
    Public Function DajXmlRacunInvoice(ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, _
                       ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, _
                       ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, _
                       ByVal FILE_NAME As String, ByVal _privitci As String) As String


        'generiraj xml
        Dim strXml As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine & _
        "<OutgoingInvoicesData xmlns:xsi = ""http://www.w3.org/2001/XMLSchema-instance"" xmlns=""http://fina.hr/eracun/erp/OutgoingInvoicesData/v3.2"">" & vbNewLine & _
        "	<Header xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">" & vbNewLine & _
        "		<SupplierID>" & OIB_SENDER & "</SupplierID>" & vbNewLine & _
        "		<InvoiceType>1</InvoiceType>" & vbNewLine & _
        "        <Sender>" & vbNewLine & _
        "          <cbc:CompanyID>" & OIB_SENDER & "</cbc:CompanyID>" & vbNewLine & _
        "          <cbc:ElectronicMail>" & MAIL_SENDER & "</cbc:ElectronicMail>" & vbNewLine & _
        "        </Sender>" & vbNewLine & _
        "        <Recipient>" & vbNewLine & _
        "          <cbc:CompanyID>" & OIB_PRIMATELJ & "</cbc:CompanyID>" & vbNewLine & _
        "          <cbc:ElectronicMail>" & MAIL_PRIMATELJ & "</cbc:ElectronicMail>" & vbNewLine & _
        "        </Recipient>" & vbNewLine & _
        "	</Header>	" & vbNewLine & _
        "    <OutgoingInvoice>	" & vbNewLine & _
        "		<BuyerID>" & OIB_PRIMATELJ & "</BuyerID>" & vbNewLine & _
        "        <InvoiceEnvelope>" & vbNewLine & _
        "			<Invoice xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"" xmlns:sac=""urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2"" xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" xmlns:sig=""urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:ext=""urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2"" xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"">" & vbNewLine & _
        "				<cac:AccountingSupplierParty>" & vbNewLine & _
        "					<cac:Party>" & vbNewLine & _
        "						<cac:PartyLegalEntity>" & vbNewLine & _
        "							<cbc:CompanyID>" & OIB_SENDER & "</cbc:CompanyID>" & vbNewLine & _
        "						</cac:PartyLegalEntity>" & vbNewLine & _
        "						<cac:PartyIdentification>" & vbNewLine & _
        "							<cbc:ID/>" & vbNewLine & _
        "						</cac:PartyIdentification>" & vbNewLine & _
        "					</cac:Party>" & vbNewLine & _
        "				</cac:AccountingSupplierParty>" & vbNewLine & _
        "				<cac:AccountingCustomerParty>" & vbNewLine & _
        "					<cac:Party>" & vbNewLine & _
        "						<cac:PartyLegalEntity>" & vbNewLine & _
        "							<cbc:CompanyID>" & OIB_PRIMATELJ & "</cbc:CompanyID>" & vbNewLine & _
        "						</cac:PartyLegalEntity>" & vbNewLine & _
        "						<cac:PartyIdentification>" & vbNewLine & _
        "							<cbc:ID/>" & vbNewLine & _
        "						</cac:PartyIdentification>" & vbNewLine & _
        "					</cac:Party>" & vbNewLine & _
        "				</cac:AccountingCustomerParty>" & vbNewLine & _
        "			</Invoice>" & vbNewLine & _
        "		</InvoiceEnvelope>" & vbNewLine & _
        DajAttachmentXML(NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, MAIL_PRIMATELJ, BROJ_RACUNA, _
                                            DATUM_RACUNA, VRIJEME_RACUNA, FILE_NAME, True) & vbNewLine

        ' A Nothing or empty list adds no extra attachments. A trailing or doubled semicolon gives
        ' an empty entry, whose file can't be read, so the whole document is not built.
        If Not _privitci Is Nothing Then
            If _privitci.Length > 0 Then
                ' Entries are split on semicolons with no trimming, so a space after a semicolon
                ' becomes part of the next file name. Example: "a.pdf;b.png" gives two entries,
                ' a.pdf as attachment 0 and b.png as attachment 1.
                Dim objPrivitci() As String = _privitci.Split(CChar(";"))
                If objPrivitci.Length > 0 Then
                    For i As Integer = 0 To objPrivitci.Length - 1
                        ' Extra attachments go in with JE_GLAVNI_DOKUMENT False, so
                        ' DajAttachmentXML writes only their Attachment element, each with the
                        ' mimeCode of its own extension and the name part of its path.
                        strXml &= DajAttachmentXML(NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, MAIL_PRIMATELJ, _
                                                   BROJ_RACUNA & "_" & i.ToString, Format(Now, "yyyy-MM-dd"), Format(Now, "HH:mm:ss"), _
                                                   objPrivitci(i), False) & vbNewLine
                    Next

                End If
            End If
        End If

        ' The closing tags come after all attachments, so each AttachedDocument sits inside
        ' OutgoingInvoice.
        strXml &= "	</OutgoingInvoice>" & vbNewLine & _
        "</OutgoingInvoicesData>"

        'funkcija vraća gotov xml
        DajXmlRacunInvoice = strXml


    End Function
    ''' <summary>
    ''' Funkcija generira atachment dio koji je potreban u xmlu
    ''' </summary>
    Private Function DajAttachmentXML(ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, _
                                  ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, _
                                  ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, _
                                  ByVal FILE_NAME As String, ByVal JE_GLAVNI_DOKUMENT As Boolean) As String

        'generiraj attachment dio xml-a
        Dim strXml As String = "     <AttachedDocument xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"" xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" xsi:schemaLocation=""urn:oasis:names:specification:ubl:schema:xsd:AttachedDocument-2 UBL-AttachedDocument-2.1.xsd"" xmlns=""urn:oasis:names:specification:ubl:schema:xsd:AttachedDocument-2"">" & vbNewLine

        ' Only the main document carries its ID, issue date and time, an empty ParentDocumentID
        ' and the sender and receiver blocks, with each party name written as both Name and
        ' RegistrationName.
        If JE_GLAVNI_DOKUMENT = True Then
            strXml &= "         <cbc:ID>" & BROJ_RACUNA & "</cbc:ID>" & vbNewLine & _
            "         <cbc:IssueDate>" & DATUM_RACUNA & "</cbc:IssueDate>" & vbNewLine & _
            "         <cbc:IssueTime>" & VRIJEME_RACUNA & "</cbc:IssueTime>" & vbNewLine & _
            "         <cbc:ParentDocumentID></cbc:ParentDocumentID>" & vbNewLine & _
            "         <cac:SenderParty>" & vbNewLine & _
            "           <cac:PartyName>" & vbNewLine & _
            "             <cbc:Name>" & NAZIV_SENDER & "</cbc:Name>" & " " & vbNewLine & _
            "           </cac:PartyName>" & vbNewLine & _
            "           <cac:PartyLegalEntity>" & " " & vbNewLine & _
            "               <cbc:RegistrationName>" & NAZIV_SENDER & "</cbc:RegistrationName>" & vbNewLine & _
            "               <cbc:CompanyID>" & OIB_SENDER & "</cbc:CompanyID>" & " " & vbNewLine & _
            "           </cac:PartyLegalEntity>" & vbNewLine & _
            "         </cac:SenderParty>" & " " & vbNewLine & _
            "         <cac:ReceiverParty>" & vbNewLine & _
            "           <cac:PartyName>" & " " & vbNewLine & _
            "             <cbc:Name>" & NAZIV_PRIMATELJ & "</cbc:Name>" & vbNewLine & _
            "           </cac:PartyName>" & " " & vbNewLine & _
            "           <cac:PartyLegalEntity>" & vbNewLine & _
            "             <cbc:RegistrationName>" & NAZIV_PRIMATELJ & "</cbc:RegistrationName>" & " " & vbNewLine & _
            "             <cbc:CompanyID>" & OIB_PRIMATELJ & "</cbc:CompanyID>" & vbNewLine & _
            "           </cac:PartyLegalEntity>" & " " & vbNewLine & _
            "         </cac:ReceiverParty>" & vbNewLine
        End If

        strXml &= "         <cac:Attachment>" & " " & vbNewLine & _
        "            <cbc:EmbeddedDocumentBinaryObject "
        ' The extension is lowercased before lookup, so "Racun.PDF" yields ".pdf" and the PDF
        ' type; a name with no extension gets the generic binary type.
        strXml &= DajMimeType(GetExtension(FILE_NAME).ToLower)
        ' The filename attribute holds only the name part of the path, and the element text is the
        ' whole file in Base64; the trailing space from DajMimeType separates the two attributes.
        strXml &= "filename=""" & GetFileName(FILE_NAME) & """>" & DajFileBas64(FILE_NAME) & "</cbc:EmbeddedDocumentBinaryObject>" & vbNewLine & _
        "         </cac:Attachment>" & vbNewLine & _
        "     </AttachedDocument>"

        'vrati generirani tekst
        DajAttachmentXML = strXml

    End Function

    ''' <summary>
    ''' Reads the whole file into memory. Any read failure, including a missing file or an empty
    ''' name, is thrown on to the caller, so SaljiRacun shows it and sends nothing.
    ''' </summary>
    Public Function DajFileBas64(ByVal file_name As String) As String

        Dim strBase64 As String = String.Empty

        Try
            ' The whole file is read into memory and grows by a third as Base64, since every 3
            ' bytes become 4 characters: a 300 KB file becomes about 400 KB of XML text.
            strBase64 = Convert.ToBase64String(File.ReadAllBytes(file_name))
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception and keeps its original stack
            ' trace.
            Throw
        End Try

        Return strBase64

    End Function

End Class
