''' <summary>
''' Runs ERacuniSlanjeRacuna as the invoicing program joins it: a real ERacuni, a database made from
''' ERacuni.sql and the stand-in eRacuniAlat.exe as the sending tool. All tests share the Documents
''' folder's inFarkturiranje_TEMP, so they stay in this one class and run one after another.
''' </summary>
Public Class SlanjeRacunaTests
    Implements IDisposable

    ''' <summary>
    ''' Namespace URI used to find the cbc elements in the generated XML.
    ''' </summary>
    Private Const CBC As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own folder, database and
    ''' files, and Dispose deletes them.
    ''' </summary>
    Private ReadOnly mapa As String = Path.Combine(Path.GetTempPath(), "eRacuniTest_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' This folder is shared by every test, which is why they must not run in parallel.
    ''' </summary>
    Private ReadOnly tempDokumenti As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "inFarkturiranje_TEMP")
    Private ReadOnly connString As String = "Data Source=" & Path.Combine(mapa, "baza.db")
    ''' <summary>
    ''' The tool runs from the test output folder; the non-empty user name and password get past the
    ''' tool's check for them.
    ''' </summary>
    Private ReadOnly baza As New ERacuni With {.eRacuniExePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eRacuniAlat.exe"),
                                               .eUserName = "korisnik", .ePassword = "lozinka", .eSoftwareID = "sw-1"}
    Private ReadOnly slanje As ERacuniSlanjeRacuna
    ''' <summary>
    ''' Counts the forms closed by Posalji's timer; tests assert one per message expected on a
    ''' failed path.
    ''' </summary>
    Private zatvorenePoruke As Integer

    Public Sub New()
        Directory.CreateDirectory(mapa)
        Directory.CreateDirectory(tempDokumenti)
        ' Removes a response left by an earlier test, so it cannot be taken as this test's answer;
        ' File.Delete does not throw when the file is missing.
        File.Delete(Path.Combine(tempDokumenti, "response.xml"))
        Using con As New SQLiteConnection(connString)
            con.Open()
            Using com As New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ERacuni.sql")), con)
                com.ExecuteNonQuery()
            End Using
        End Using
        slanje = New ERacuniSlanjeRacuna(baza, connString)
        ' Fixed small content; XmlSeGradiBezSlanja compares its base64 form.
        File.WriteAllBytes(Datoteka("racun.pdf"), {37, 80, 68, 70, 45, 1, 2, 3, 4})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mapa, True)
    End Sub

    Private Function Datoteka(ByVal ime As String) As String
        Return Path.Combine(mapa, ime)
    End Function

    ''' <summary>
    ''' Sends racun.pdf from the sender nazivSender for the working row rbr; every message box shown
    ''' on the way is closed and counted in zatvorenePoruke.
    ''' </summary>
    Private Function Posalji(ByVal nazivSender As String, ByVal privitci As String, ByVal rbr As Integer) As Boolean
        ' A Windows Forms timer ticks through the thread's message loop. While SaljiRacun shows a
        ' modal message, that message's loop keeps the timer ticking, so the message gets closed
        ' and the call can return.
        Dim zatvarac As New Timer With {.Interval = 200}
        AddHandler zatvarac.Tick, Sub()
                                      ' ToArray copies the collection first, because closing a
                                      ' form removes it from OpenForms during the loop.
                                      For Each poruka As Form In Application.OpenForms.Cast(Of Form).ToArray
                                          poruka.Close()
                                          zatvorenePoruke += 1
                                      Next
                                  End Sub
        zatvarac.Start()
        Try
            ' IDDokument is 7 and document type 1 in every send; only the sender name, the
            ' attachments and rbr vary.
            Return slanje.SaljiRacun(nazivSender, "12345678901", "prodaja@firma.hr", "Kupac d.d.", "10987654321", "nabava@kupac.hr",
                                     "R-1/2026", "2026-12-15", "10:30:00", Datoteka("racun.pdf"), privitci, 7, rbr, 1)
        Finally
            ' Disposing the timer in Finally stops it even if SaljiRacun throws, so no later test
            ' has its forms closed.
            zatvarac.Dispose()
        End Try
    End Function

    Private Function RedciUBazi() As DataTable
        Dim tablica As New DataTable
        Using con As New SQLiteConnection(connString)
            con.Open()
            ' Reads the table straight from the database, independent of both in-memory lists.
            Using citac As SQLiteDataReader = New SQLiteCommand("SELECT ID, IDDokument, ElectronicID, FileName, Privitci FROM ERacuni", con).ExecuteReader
                tablica.Load(citac)
            End Using
        End Using
        Return tablica
    End Function

    Private Function Poslano() As Object()
        ' The POSLANO value of each working row, in row order.
        Return slanje.TablicaDokumenti.Rows.Cast(Of DataRow).Select(Function(r) r("POSLANO")).ToArray
    End Function

    ''' <summary>
    ''' The state after a refused send: no ElectronicID, no database row, no record in baza, and the
    ''' single working row still has POSLANO 0.
    ''' </summary>
    Private Sub NistaNijeZabiljezeno()
        Assert.Equal(String.Empty, slanje.TrenutniElectronicID)
        Assert.Equal(0, RedciUBazi.Rows.Count)
        Assert.Equal(0, baza.TablicaDokumenti.Rows.Count)
        Assert.Equal({CObj(0)}, Poslano)
    End Sub

    <Fact>
    Public Sub DokumentBezPrivitakaSeSaljeIBiljezi()
        ' Two rows are added so the test can check that only the row with the matching RBR is
        ' marked.
        slanje.TablicaDokumenti.Rows.Add(1)
        Dim rbr As Integer = slanje.TablicaDokumenti.Rows.Add(2)("RBR")

        Assert.True(Posalji("Firma d.o.o.", "", rbr))
        Dim electronicId As String = slanje.TrenutniElectronicID
        Assert.NotEmpty(electronicId)
        Assert.Equal(0, zatvorenePoruke)
        Dim poslani As New XmlDocument
        ' The XML that was sent is left in the temp folder as invoice.xml.
        poslani.Load(Path.Combine(tempDokumenti, "invoice.xml"))
        Assert.Equal("OutgoingDocumentsData", poslani.DocumentElement.LocalName)

        Dim redak As DataRow = RedciUBazi.Rows(0)
        Assert.Equal({"7", electronicId, "racun.pdf"}, {redak("IDDokument").ToString, redak("ElectronicID"), redak("FileName")})
        Dim zapis As DataRow = baza.TablicaDokumenti.Rows(0)
        ' DatumDokumenta joins DATUM_RACUNA and VRIJEME_RACUNA: "2026-12-15" and "10:30:00" give
        ' 2026-12-15 10:30:00.
        Assert.Equal({redak("ID"), CObj(7), electronicId, "racun.pdf", "Firma d.o.o.", CDate("2026-12-15 10:30:00")},
                     {zapis("ID"), zapis("IDDokument"), zapis("ElectronicID"), zapis("FILE_NAME"), zapis("NAZIV_SENDER"), zapis("DatumDokumenta")})
        Assert.Equal({CObj(0), CObj(1)}, Poslano)

        ' Sending the same row again is not refused; it gets a new ElectronicID and a second
        ' database row.
        Assert.True(Posalji("Firma d.o.o.", "", rbr))
        Assert.NotEqual(electronicId, slanje.TrenutniElectronicID)
        Assert.Equal(2, RedciUBazi.Rows.Count)
    End Sub

    <Fact>
    Public Sub RacunSPrivitcimaSaljeSvakuDatotekuSMimeKodom()
        File.WriteAllText(Datoteka("opis.txt"), "opis racuna")
        ' A file with no extension and binary content is expected to get application/octet-stream.
        File.WriteAllBytes(Datoteka("PRILOG"), {0, 255, 10})
        Dim privitci As String = Datoteka("opis.txt") & ";" & Datoteka("PRILOG")

        Assert.True(Posalji("Firma d.o.o.", privitci, slanje.TablicaDokumenti.Rows.Add(1)("RBR")))

        Dim poslani As New XmlDocument
        poslani.Load(Path.Combine(tempDokumenti, "invoice.xml"))
        Assert.Equal("OutgoingInvoicesData", poslani.DocumentElement.LocalName)
        Dim prilozi As XmlNodeList = poslani.GetElementsByTagName("EmbeddedDocumentBinaryObject", CBC)
        ' The main file comes first, then the attachments in the order they appear in the
        ' semicolon-separated list.
        Assert.Equal(3, prilozi.Count)
        Dim ocekivano = {({"application/pdf", "racun.pdf"}), ({"text/plain", "opis.txt"}), ({"application/octet-stream", "PRILOG"})}
        For i As Integer = 0 To 2
            Dim prilog As XmlElement = prilozi(i)
            Assert.Equal("OutgoingInvoice", prilog.ParentNode.ParentNode.ParentNode.LocalName)
            Assert.Equal(ocekivano(i), {prilog.GetAttribute("mimeCode"), prilog.GetAttribute("filename")})
            Assert.Equal(File.ReadAllBytes(Datoteka(ocekivano(i)(1))), Convert.FromBase64String(prilog.InnerText))
        Next
        ' The attachment string is stored in the database as it was passed.
        Assert.Equal(privitci, RedciUBazi.Rows(0)("Privitci"))
    End Sub

    <Fact>
    Public Sub OdbijeniDokumentSeNeBiljezi()
        ' The first call uses a sender name containing "&"; the second, on the same row, names an
        ' attachment file that does not exist. Both return False, and each closes one message.
        Assert.False(Posalji("Firma & sin", "", slanje.TablicaDokumenti.Rows.Add(1)("RBR")))
        Assert.False(Posalji("Firma d.o.o.", Datoteka("nema.txt"), slanje.TablicaDokumenti.Rows(0)("RBR")))
        Assert.Equal(2, zatvorenePoruke)
        NistaNijeZabiljezeno()
    End Sub

    <Fact>
    Public Sub XmlSeGradiBezSlanja()
        Dim sadrzaj As String = Convert.ToBase64String(File.ReadAllBytes(Datoteka("racun.pdf")))
        ' The result is plain base64 of the file bytes, and a missing file throws
        ' FileNotFoundException.
        Assert.Equal(sadrzaj, slanje.DajFileBas64(Datoteka("racun.pdf")))
        Assert.Throws(Of FileNotFoundException)(Function() slanje.DajFileBas64(Datoteka("nema.pdf")))

        Dim opci As New XmlDocument
        opci.LoadXml(slanje.DajXmlRacunGeneralDocument("Firma", "12345678901", "a@firma.hr", "Kupac", "10987654321", "b@kupac.hr",
                                                       "R-9", "2026-12-15", "08:00:00", Datoteka("racun.pdf"), "x.txt"))
        Assert.Equal("OutgoingDocumentsData", opci.DocumentElement.LocalName)
        Assert.Equal("12345678901", opci.DocumentElement("Header")("Sender")("cbc:CompanyID").InnerText)
        Assert.Equal("R-9", opci.GetElementsByTagName("ID", CBC)(0).InnerText)
        Dim prilog As XmlElement = opci.GetElementsByTagName("EmbeddedDocumentBinaryObject", CBC).Cast(Of XmlElement).Single
        Assert.Equal({"application/pdf", "racun.pdf", sadrzaj}, {prilog.GetAttribute("mimeCode"), prilog.GetAttribute("filename"), prilog.InnerText})

        ' An empty string and Nothing both give an invoice with only the main file embedded.
        For Each privitci As String In {"", Nothing}
            Dim racun As New XmlDocument
            racun.LoadXml(slanje.DajXmlRacunInvoice("Firma", "12345678901", "a@firma.hr", "Kupac", "10987654321", "b@kupac.hr",
                                                    "R-9", "2026-12-15", "08:00:00", Datoteka("racun.pdf"), privitci))
            Assert.Equal("OutgoingInvoicesData", racun.DocumentElement.LocalName)
            Assert.Equal(1, racun.GetElementsByTagName("EmbeddedDocumentBinaryObject", CBC).Count)
        Next
    End Sub

    <Fact>
    Public Sub BezOdgovoraAlataNistaSeNeBiljezi()
        Assert.True(Posalji("Firma d.o.o.", "", slanje.TablicaDokumenti.Rows.Add(1)("RBR")))
        ' /bin/true writes no response. The response.xml left by the first send is not taken as
        ' this call's answer, since the call returns False.
        baza.eRacuniExePath = "/bin/true"
        Assert.False(Posalji("Firma d.o.o.", "", slanje.TablicaDokumenti.Rows.Add(2)("RBR")))
        Assert.Equal(1, zatvorenePoruke)
        Assert.Equal(String.Empty, slanje.TrenutniElectronicID)
        ' Only the first send left a database row and a record in baza.
        Assert.Equal({1, 1}, {RedciUBazi.Rows.Count, baza.TablicaDokumenti.Rows.Count})
        Assert.Equal({CObj(1), CObj(0)}, Poslano)
    End Sub

    <Fact>
    Public Sub BezMapeInFarkturiranjeTempNistaSeNeSalje()
        ' The shared folder is moved aside, and Finally puts it back even when an assertion fails.
        Directory.Move(tempDokumenti, tempDokumenti & "_sacuvano")
        Try
            Assert.False(Posalji("Firma d.o.o.", "", slanje.TablicaDokumenti.Rows.Add(1)("RBR")))
            ' SaljiRacun does not create the folder itself.
            Assert.False(Directory.Exists(tempDokumenti))
        Finally
            Directory.Move(tempDokumenti & "_sacuvano", tempDokumenti)
        End Try
        Assert.Equal(2, zatvorenePoruke)
        NistaNijeZabiljezeno()
    End Sub

    <Fact>
    Public Sub RbrBezRetkaNeMijenjaRadnuListu()
        slanje.TablicaDokumenti.Rows.Add(1)
        ' RBR 99 matches no working row. The send still succeeds and is recorded in the database
        ' and in baza, but the working list is left unchanged.
        Assert.True(Posalji("Firma d.o.o.", "", 99))
        Assert.Equal(1, RedciUBazi.Rows.Count)
        Assert.Equal(1, baza.TablicaDokumenti.Rows.Count)
        Assert.Equal({CObj(0)}, Poslano)
    End Sub

End Class
