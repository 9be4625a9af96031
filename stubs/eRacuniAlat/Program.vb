''' <summary>
''' Stand-in for the external e-invoice sending tool and the service behind it, which can't be had
''' here. It takes the command line that ERacuniSlanjeRacuna.SaljiRacun builds, refuses the
''' document as the service would or accepts it with a new Id, and writes response.xml (Error, Id,
''' Date) into the output folder.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)

        'parametri oblika -ime vrijednost; prazna vrijednost kad iza imena odmah slijedi sljedeće ime
        Dim parametri As New Dictionary(Of String, String)
        For i As Integer = 0 To args.Length - 1
            If args(i).StartsWith("-") Then
                parametri(args(i).Substring(1)) = If(i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("-"), args(i + 1), String.Empty)
            End If
        Next

        Dim outputDir As String = Parametar(parametri, "outputdir")
        Dim strGreska As String = Provjeri(parametri)
        Dim strId As String = String.Empty

        If strGreska.Length = 0 Then
            'novi id je za jedan veći od zadnjeg danog, koji se čuva u izlaznom folderu
            Dim idPutanja As String = outputDir & "\zadnjiId.txt"
            Dim zadnjiId As Integer = 0
            If File.Exists(idPutanja) Then zadnjiId = CInt(File.ReadAllText(idPutanja).Trim)
            strId = (zadnjiId + 1).ToString
            File.WriteAllText(idPutanja, strId)
        End If

        Dim odgovor As New XmlDocument With {.PreserveWhitespace = True}
        odgovor.AppendChild(odgovor.CreateXmlDeclaration("1.0", "utf-8", Nothing))
        Dim korijen As XmlNode = odgovor.AppendChild(odgovor.CreateElement("Response"))
        korijen.AppendChild(odgovor.CreateElement("Error")).InnerText = strGreska
        korijen.AppendChild(odgovor.CreateElement("Id")).InnerText = strId
        korijen.AppendChild(odgovor.CreateElement("Date")).InnerText = Now.ToString("yyyy-MM-dd HH:mm:ss")
        odgovor.Save(outputDir & "\response.xml")

    End Sub

    Private Function Parametar(ByVal parametri As Dictionary(Of String, String), ByVal ime As String) As String
        Dim vrijednost As String = String.Empty
        parametri.TryGetValue(ime, vrijednost)
        Return If(vrijednost, String.Empty)
    End Function

    ''' <summary>
    ''' Returns why the service refuses the document, or an empty string when it accepts it.
    ''' </summary>
    Private Function Provjeri(ByVal parametri As Dictionary(Of String, String)) As String

        If Parametar(parametri, "method") <> "send" Then Return "Nepoznata metoda: " & Parametar(parametri, "method")
        If Parametar(parametri, "id").Length = 0 OrElse Parametar(parametri, "pass").Length = 0 Then Return "Nedostaje korisničko ime ili lozinka."

        Dim fileName As String = Parametar(parametri, "filename")
        If Not File.Exists(fileName) Then Return "Dokument ne postoji: " & fileName

        Dim dokument As New XmlDocument
        dokument.XmlResolver = Nothing
        Try
            dokument.Load(fileName)
        Catch ex As XmlException
            Return "Dokument nije ispravan XML: " & ex.Message
        End Try

        Dim oibSender As XmlElement = dokument.DocumentElement.Item("Header")?.Item("Sender")?.Item("cbc:CompanyID")
        If oibSender Is Nothing OrElse oibSender.InnerText <> Parametar(parametri, "oib") Then
            Return "OIB pošiljatelja u dokumentu ne odgovara OIB-u " & Parametar(parametri, "oib") & "."
        End If

        Return String.Empty

    End Function

End Module
