''' <summary>
''' arma holds four string properties, tpArma, nSerie, nCano and descr, each backed by a private
''' field and passed through without checks. Every one starts as Nothing until set, and numbers such
''' as nSerie or nCano keep any leading zeros because they are stored as text.
''' </summary>
Public Class arma
    Private _tpArma As String
    Private _nSerie As String
    Private _nCano As String
    Private _descr As String

    Public Property tpArma As String
        Get
            Return _tpArma
        End Get
        Set(ByVal value As String)
            _tpArma = value
        End Set
    End Property

    Public Property nSerie As String
        Get
            Return _nSerie
        End Get
        Set(ByVal value As String)
            _nSerie = value
        End Set
    End Property

    Public Property nCano As String
        Get
            Return _nCano
        End Get
        Set(ByVal value As String)
            _nCano = value
        End Set
    End Property

    Public Property descr As String
        Get
            Return _descr
        End Get
        Set(ByVal value As String)
            _descr = value
        End Set
    End Property

End Class
