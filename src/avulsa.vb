''' <summary>
''' avulsa holds eleven properties, each read and written straight through its private field with no
''' checks. There are eight strings, two dates, dEmi and dPag, and one amount, vDAR. Identifiers
''' such as CNPJ, matr, fone and nDAR are kept as text, so any leading zeros and punctuation stay as
''' given. Nothing is computed from the values, so a caller that needs vDAR rounded or dPag after
''' dEmi must handle that itself.
''' </summary>
Public Class avulsa
    Private _CNPJ As String
    Private _xOrgao As String
    Private _matr As String
    Private _xAgente As String
    Private _fone As String
    Private _UF As String
    Private _nDAR As String
    ''' <summary>
    ''' A DateTime that was never set stays at DateTime.MinValue, not Nothing, so a caller cannot
    ''' tell an unset date from that value.
    ''' </summary>
    Private _dEmi As DateTime
    ''' <summary>
    ''' Starts at 0 when not set, the same as an explicit zero amount.
    ''' </summary>
    Private _vDAR As Double
    Private _repEmi As String
    ''' <summary>
    ''' Like dEmi, it reads as DateTime.MinValue until set.
    ''' </summary>
    Private _dPag As DateTime

    Public Property CNPJ As String
        Get
            Return _CNPJ
        End Get
        Set(ByVal value As String)
            _CNPJ = value
        End Set
    End Property

    Public Property xOrgao As String
        Get
            Return _xOrgao
        End Get
        Set(ByVal value As String)
            _xOrgao = value
        End Set
    End Property

    Public Property matr As String
        Get
            Return _matr
        End Get
        Set(ByVal value As String)
            _matr = value
        End Set
    End Property

    Public Property xAgente As String
        Get
            Return _xAgente
        End Get
        Set(ByVal value As String)
            _xAgente = value
        End Set
    End Property

    Public Property fone As String
        Get
            Return _fone
        End Get
        Set(ByVal value As String)
            _fone = value
        End Set
    End Property

    Public Property UF As String
        Get
            Return _UF
        End Get
        Set(ByVal value As String)
            _UF = value
        End Set
    End Property

    Public Property nDAR As String
        Get
            Return _nDAR
        End Get
        Set(ByVal value As String)
            _nDAR = value
        End Set
    End Property

    Public Property dEmi As DateTime
        Get
            Return _dEmi
        End Get
        Set(ByVal value As DateTime)
            _dEmi = value
        End Set
    End Property

    Public Property vDAR As Double
        Get
            Return _vDAR
        End Get
        Set(ByVal value As Double)
            _vDAR = value
        End Set
    End Property

    Public Property repEmi As String
        Get
            Return _repEmi
        End Get
        Set(ByVal value As String)
            _repEmi = value
        End Set
    End Property

    Public Property dPag As DateTime
        Get
            Return _dPag
        End Get
        Set(ByVal value As DateTime)
            _dPag = value
        End Set
    End Property

End Class
