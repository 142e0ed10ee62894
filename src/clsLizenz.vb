''' <summary>
''' Holds license and installation data as plain properties, each reading and writing its own
''' private field with no checks, so any value, including Nothing for strings, is accepted as given.
''' The constructor gives every field a starting value, putting a new instance in demo mode until
''' callers overwrite it. Nothing here computes or compares these values; code that uses the class
''' decides what they mean.
''' </summary>
Public Class clsLizenz
    ''' <summary>
    ''' Starts True in New, so an instance counts as demo until a caller sets Demo to False.
    ''' </summary>
    Private _Demo As Boolean
    Private _LizenzNumber As Long
    Private _InstallNumber As Long
    Private _ProductKey As String
    Private _Product As Long
    Private _ProduktTitel As String
    Private _LizenzFileExist As Boolean
    ''' <summary>
    ''' Set to 999 in New; the class never interprets this number itself.
    ''' </summary>
    Private _InstallDays As Integer
    Private _Inhaber As String
    Private _PLZ As String
    Private _Ort As String
    Private _Strasse As String
    ''' <summary>
    ''' After New this holds today's date at midnight, not the current time.
    ''' </summary>
    Private _LizenzControlDate As Date
    Private _AnzahlPDALizenzen As Integer
    Private _ArtikelLager As Boolean

    Public Property Demo() As Boolean
        Get
            Return _Demo
        End Get
        Set(ByVal Value As Boolean)
            _Demo = Value
        End Set
    End Property

    Public Property LizenzFileExist() As Boolean
        Get
            Return _LizenzFileExist
        End Get
        Set(ByVal Value As Boolean)
            _LizenzFileExist = Value
        End Set
    End Property

    Public Property LizenzNumber() As Long
        Get
            Return _LizenzNumber
        End Get
        Set(ByVal Value As Long)
            _LizenzNumber = Value
        End Set
    End Property

    Public Property InstallNumber() As Long
        Get
            Return _InstallNumber
        End Get
        Set(ByVal Value As Long)
            _InstallNumber = Value
        End Set
    End Property
    
    Public Property ProductKey() As String
        Get
            Return _ProductKey
        End Get
        Set(ByVal Value As String)
            _ProductKey = Value
        End Set
    End Property

    Public Property Product() As Long
        Get
            Return _Product
        End Get
        Set(ByVal Value As Long)
            _Product = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name and its backing field are spelled differently (Titel against Produkt), so
    ''' a text search for one name misses the other.
    ''' </summary>
    Public Property ProductTitel() As String
        Get
            Return _ProduktTitel
        End Get
        Set(ByVal Value As String)
            _ProduktTitel = Value
        End Set
    End Property

    Public Property InstallDays() As Integer
        Get
            Return _InstallDays
        End Get
        Set(ByVal Value As Integer)
            _InstallDays = Value
        End Set
    End Property

    Public Property Inhaber() As String
        Get
            Return _Inhaber
        End Get
        Set(ByVal Value As String)
            _Inhaber = Value
        End Set
    End Property

    Public Property PLZ() As String
        Get
            Return _PLZ
        End Get
        Set(ByVal Value As String)
            _PLZ = Value
        End Set
    End Property

    Public Property Ort() As String
        Get
            Return _Ort
        End Get
        Set(ByVal Value As String)
            _Ort = Value
        End Set
    End Property

    Public Property Strasse() As String
        Get
            Return _Strasse
        End Get
        Set(ByVal Value As String)
            _Strasse = Value
        End Set
    End Property

    Public Property LizenzControlDate() As Date
        Get
            Return _LizenzControlDate
        End Get
        Set(ByVal Value As Date)
            _LizenzControlDate = Value
        End Set
    End Property

    Public Property AnzahlPDALizenzen() As Integer
        Get
            Return _AnzahlPDALizenzen
        End Get
        Set(ByVal Value As Integer)
            _AnzahlPDALizenzen = Value
        End Set
    End Property

    Public Property ArtikelLager() As Boolean
        Get
            Return _ArtikelLager
        End Get
        Set(ByVal Value As Boolean)
            _ArtikelLager = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets all fifteen fields explicitly, so string properties return "" rather than Nothing, and
    ''' numeric counts start at 0 until a caller assigns them.
    ''' </summary>
    Public Sub New()
        _Demo = True
        _LizenzNumber = 0
        _InstallNumber = 0
        _ProductKey = ""
        _Product = 0
        _ProduktTitel = ""
        _LizenzFileExist = False
        _InstallDays = 999
        _Inhaber = ""
        _PLZ = ""
        _Ort = ""
        _Strasse = ""
        ' Date drops the time part of Now; an instance created at 14:30 stores that same day at
        ' 00:00, in local time.
        _LizenzControlDate = Now().Date
        _AnzahlPDALizenzen = 0
        _ArtikelLager = False
    End Sub

End Class
