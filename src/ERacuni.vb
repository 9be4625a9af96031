''' <summary>
''' The invoice database object handed to ERacuniSlanjeRacuna: the sending tool's settings and the
''' in-memory list of documents recorded in the ERacuni table.
''' </summary>
Public Class ERacuni

    Private _TablicaDokumenti As DataTable      'tablica poslanih dokumenata
    Private _eUserName As String    'korisničko ime za slanje
    Private _ePassword As String    'lozinka za slanje
    Private _eSoftwareID As String  'id softwarea
    Private _eRacuniExePath As String   'putanja alata za slanje

    Public Property TablicaDokumenti() As DataTable       'property tablice poslanih dokumenata
        Get
            Return _TablicaDokumenti
        End Get
        Set(ByVal value As DataTable)
            _TablicaDokumenti = value
        End Set
    End Property

    Public Property eUserName() As String       'korisničko ime za slanje
        Get
            Return _eUserName
        End Get
        Set(ByVal value As String)
            _eUserName = value
        End Set
    End Property

    Public Property ePassword() As String       'lozinka za slanje
        Get
            Return _ePassword
        End Get
        Set(ByVal value As String)
            _ePassword = value
        End Set
    End Property

    Public Property eSoftwareID() As String     'id softwarea
        Get
            Return _eSoftwareID
        End Get
        Set(ByVal value As String)
            _eSoftwareID = value
        End Set
    End Property

    Public Property eRacuniExePath() As String      'putanja alata za slanje
        Get
            Return _eRacuniExePath
        End Get
        Set(ByVal value As String)
            _eRacuniExePath = value
        End Set
    End Property

    ''' <summary>
    ''' Sets up the list of sent documents with the columns that DodajRedakRacun fills; ID is the
    ''' rowid of the document's row in the ERacuni table.
    ''' </summary>
    Private Sub InicijalizirajTablice()

        _TablicaDokumenti = New DataTable("ERacuni")

        With _TablicaDokumenti.Columns
            .Add(New DataColumn("ID", GetType(Int64)))
            .Add(New DataColumn("IDDokument", GetType(Int32)))
            .Add(New DataColumn("VrstaDokumenta", GetType(Integer)))
            .Add(New DataColumn("StatusDokumenta", GetType(Integer)))
            .Add(New DataColumn("DatumObrade", GetType(Date)))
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
            .Add(New DataColumn("ElectronicID", GetType(String)))
            .Add(New DataColumn("DatumDokumenta", GetType(Date)))
        End With

    End Sub

    ''' <summary>
    ''' The settings are set by the program that creates the object; the list starts empty.
    ''' </summary>
    Public Sub New()

        InicijalizirajTablice()

    End Sub

End Class
