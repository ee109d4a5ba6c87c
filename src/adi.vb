''' <summary>
''' adi holds four values, nAdicao, nSeqAdic, cFabricante and vDescDI, as properties that store and
''' return their private fields unchanged. The three strings start as Nothing and vDescDI starts at
''' 0.
''' </summary>
Public Class adi
    Private _nAdicao As String
    Private _nSeqAdic As String
    Private _cFabricante As String
    ''' <summary>
    ''' A Double, so it holds fractional values without rounding to cents.
    ''' </summary>
    Private _vDescDI As Double

    Public Property nAdicao As String
        Get
            Return _nAdicao
        End Get
        Set(ByVal value As String)
            _nAdicao = value
        End Set
    End Property

    Public Property nSeqAdic As String
        Get
            Return _nSeqAdic
        End Get
        Set(ByVal value As String)
            _nSeqAdic = value
        End Set
    End Property

    Public Property cFabricante As String
        Get
            Return _cFabricante
        End Get
        Set(ByVal value As String)
            _cFabricante = value
        End Set
    End Property

    Public Property vDescDI As Double
        Get
            Return _vDescDI
        End Get
        Set(ByVal value As Double)
            _vDescDI = value
        End Set
    End Property

End Class
