''' <summary>
''' Example: does the calling invoicing program's part for one document. It prepares the database
''' and the temp folder, creates ERacuni and ERacuniSlanjeRacuna, adds the document to the working
''' list and sends it with SaljiRacun.
''' </summary>
Module Program

    ''' <summary>
    ''' Expects exactly 18 arguments in the order of the usage text and exits with 1 otherwise;
    ''' args(6), the document type, is the only one not stored in the row and goes last to
    ''' SaljiRacun.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer

        If args.Length <> 18 Then
            Console.WriteLine("Upotreba: eRacuniPrimjer.exe baza.db alat.exe korisnik lozinka softwareid " &
                              "IDDokument vrsta nazivPosiljatelja oibPosiljatelja mailPosiljatelja " &
                              "nazivPrimatelja oibPrimatelja mailPrimatelja brojRacuna datum vrijeme datoteka ""privitak1;privitak2""")
            Return 1
        End If

        'tablica ERacuni i folder inFarkturiranje_TEMP, koje SaljiRacun očekuje
        Dim connString As String = "Data Source=" & args(0)
        Using con As New SQLiteConnection(connString)
            con.Open()
            ' The script is read from the executable's own folder, not the working directory, and
            ' runs against the database named in args(0).
            Using com As New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ERacuni.sql")), con)
                com.ExecuteNonQuery()
            End Using
        End Using
        ' CreateDirectory does nothing when the folder already exists; without the folder
        ' SaljiRacun sends nothing.
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "inFarkturiranje_TEMP"))

        Dim baza As New ERacuni With {.eRacuniExePath = args(1), .eUserName = args(2), .ePassword = args(3), .eSoftwareID = args(4)}
        Dim slanje As New ERacuniSlanjeRacuna(baza, connString)

        ' RBR is never set here; it is read back from the row after Rows.Add.
        Dim redak As DataRow = slanje.TablicaDokumenti.NewRow
        redak("IDDokument") = CInt(args(5))
        redak("NAZIV_SENDER") = args(7)
        redak("OIB_SENDER") = args(8)
        redak("MAIL_SENDER") = args(9)
        redak("NAZIV_PRIMATELJ") = args(10)
        redak("OIB_PRIMATELJ") = args(11)
        redak("MAIL_PRIMATELJ") = args(12)
        redak("BROJ_RACUNA") = args(13)
        redak("DATUM_RACUNA") = args(14)
        redak("VRIJEME_RACUNA") = args(15)
        redak("FILE_NAME") = Path.GetFileName(args(16))
        redak("FULL_FILE_NAME") = args(16)
        redak("Privitci") = args(17)
        ' The row must be in the working list before sending, because SaljiRacun marks POSLANO
        ' only on the row whose RBR it is given.
        slanje.TablicaDokumenti.Rows.Add(redak)

        Dim poslano As Boolean = slanje.SaljiRacun(redak("NAZIV_SENDER"), redak("OIB_SENDER"), redak("MAIL_SENDER"),
                                                   redak("NAZIV_PRIMATELJ"), redak("OIB_PRIMATELJ"), redak("MAIL_PRIMATELJ"),
                                                   redak("BROJ_RACUNA"), redak("DATUM_RACUNA"), redak("VRIJEME_RACUNA"),
                                                   redak("FULL_FILE_NAME"), redak("Privitci"), redak("IDDokument"), redak("RBR"), CInt(args(6)))

        Console.WriteLine("SaljiRacun: " & poslano.ToString)
        Console.WriteLine("ElectronicID: " & slanje.TrenutniElectronicID)
        ' baza's list starts empty, so after a successful send it holds just this document's
        ' record.
        For Each zapis As DataRow In baza.TablicaDokumenti.Rows
            For Each stupac As DataColumn In baza.TablicaDokumenti.Columns
                Console.WriteLine("  " & stupac.ColumnName & " = " & zapis(stupac).ToString)
            Next
        Next
        Console.WriteLine("POSLANO: " & redak("POSLANO").ToString)

        ' Exit codes are 0 when sent, 2 when not sent and 1 for wrong usage.
        Return If(poslano, 0, 2)

    End Function

End Module
