' RenlaTorDest polls C_WebService.ConsultaNfeManifest on a background thread and saves each
' response as one row of the table PelteRioManifest. It then writes the whole DataSet to the XML
' file at Diretorio. OpenOrCreateDB must run first so that ds and dt exist. PushONOFF then starts
' the loop or sets it to stop. Each pass copies the response into d0–d17, SaveRow turns those into
' a row, and ultNSUCon moves forward only when that save succeeds. iQuery filters the same table
' for a grid. The pausar flag is shared between the caller's thread and the worker.
Imports System.Threading

Public Class RenlaTorDest
    Public UrlAcesso As C_WebService.ListaUrl
    ''AUXILIARES
    Dim DtPlay As String
    Dim ConsultaThread, ChecaLicensaThread As Threading.Thread
    Dim Contexto As SynchronizationContext
    ''' <summary>
    ''' True means stopped, so the first PushONOFF call starts polling.
    ''' </summary>
    Public pausar As Boolean = True
    Public stop1 As Boolean = False
    Dim lvi As Windows.Forms.ListViewItem
    Dim lvi2 As Windows.Forms.ListViewItem
    Dim lvi3 As Windows.Forms.ListViewItem

    Dim htag As String




    ''MAIN
    Dim WebS As New C_WebService(UrlAcesso)
    Dim RetornoConsulta As C_WebService.RetRetorno = New C_WebService.RetRetorno
    ''' <summary>
    ''' Gains one line for each receipt in every response and keeps growing for the life of the
    ''' instance.
    ''' </summary>
    Dim Retorno As String = "Retorno: "
    ''' <summary>
    ''' The first request asks from "0"; after each saved response the value becomes that response's
    ''' ultNSU.
    ''' </summary>
    Dim ultNSUCon As String = "0"
    Dim ListagemDes As ArrayList
    Public ReceiptKey, ManifestKey As String

    Public STATUS As Boolean = False
    Private TipoOBJ As Integer = 5
    Public iUF, iUFCod, iultNSUCon, iIndNFE, iindEMI, iCNPJ As String
    Public iObject As Object
    Public Diretorio, iAmbiente As String
    Public iConsultaSimples As Boolean = False
    Public oCount, oSituation As String
    'Datagrid
    Public dt As DataTable
    Public ds As DataSet
    Public dr As DataRow
    Public dv As DataView

    ''' <summary>
    ''' Hold the latest response's fields between ConsultaNFE and SaveRow; dN goes to column N of
    ''' dt.
    ''' </summary>
    Dim d0, d1, d2, d3, d4, d5, d6, d7, d8, d9, d10, d11, d12, d13, d14, d15, d16, d17 As String

    ''' <summary>
    ''' Reads and writes the pausar flag that the polling loop checks.
    ''' </summary>
    Public Property Pausar1 As Boolean
        Get
            Return pausar
        End Get
        Set(ByVal value As Boolean)
            pausar = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the shared Ncert of CertificadoDigital and returns Nothing.
    ''' </summary>
    Friend Function SetCertificadoNRS(ByVal NumeroSerie As String)
        CertificadoDigital.Ncert = NumeroSerie
    End Function

    ''' <summary>
    ''' When paused, it records the caller's SynchronizationContext so that rows can be added back
    ''' on that thread, then starts a new worker. Otherwise it only sets pausar, and the worker
    ''' stops at the top of its next pass, after the request in progress has finished.
    ''' </summary>
    Public Function PushONOFF()
        If pausar = True Then
            pausar = False
            Contexto = SynchronizationContext.Current
            ' In the background, so that closing the window ends the program while a row waits for it.
            ConsultaThread = New Threading.Thread(AddressOf Me.ConsultaNFE) With {.IsBackground = True}
            ConsultaThread.Start()

        Else
            pausar = True

        End If

    End Function
    ''' <summary>
    ''' Tries a late-bound Count first, then the length of ToString, then 0. A list of 4 items gives
    ''' 4, a string "ABC" gives 3, and Nothing gives 0.
    ''' </summary>
    Public Function oContar() As Integer
        Try
            Return iObject.Count
        Catch ex As Exception
            Try
                Return iObject.ToString.Length
            Catch ex2 As Exception
                Return 0
            End Try
        End Try
    End Function
    Public Function ConsultaNFE()
        ' The URL is chosen again from iUF and iAmbiente every time polling starts, and WebS calls it.
        UrlAcesso = WsUrls.BuscaURL(iUF, iAmbiente)
        WebS = New C_WebService(UrlAcesso)

        ' pausar is read only here, so a stop takes effect between requests, not during one.
        Do
            If pausar = True Then
                oSituation = "PARADO"
                Exit Do
            End If
            oSituation = "EXECUÇÃO"
            RetornoConsulta = WebS.ConsultaNfeManifest(ultNSUCon, iIndNFE, iindEMI, iCNPJ, iUFCod)
            For Each Ret As C_WebService.RetRecibo In RetornoConsulta.L_Retornos
                Retorno &= vbNewLine & "Codigo Digital: " & Ret.UltNSUConsultado
            Next
            htag = RetornoConsulta.chNFE
            Try
                ' This count is taken before the new row is added, so it lags the table by one; if
                ' dt is Nothing the error is ignored.
                oCount = dt.Rows.Count
            Catch ex As Exception

            End Try
            '_____________________________________________

            d0 = RetornoConsulta.chNFE
            d1 = RetornoConsulta.CNPJ
            d2 = RetornoConsulta.IE
            d3 = RetornoConsulta.msgResultado
            d4 = RetornoConsulta.tpAmb
            d5 = RetornoConsulta.CSiteConfig
            d6 = RetornoConsulta.cSiteNF
            d7 = RetornoConsulta.cStat
            d8 = RetornoConsulta.cUF
            d9 = RetornoConsulta.DataEmi
            d10 = RetornoConsulta.descEvento
            d11 = RetornoConsulta.dhevento
            d12 = RetornoConsulta.dhRecbto
            d13 = RetornoConsulta.dhResp
            d14 = RetornoConsulta.digitalValor
            d15 = RetornoConsulta.ultNSU
            d16 = RetornoConsulta.xnome
            ' SaveRow writes Now into column 17 itself and does not use d17.
            d17 = Now

            ' The row is added on the thread that started polling, where the grid bound to dt lives.
            Dim Salvo As String
            ' Contexto is Nothing when polling was started from a thread without a context, and
            ' then SaveRow runs on the worker. Send blocks until SaveRow returns, so Salvo is set
            ' before the check below.
            If Contexto Is Nothing Then
                Salvo = SaveRow()
            Else
                Contexto.Send(Sub() Salvo = SaveRow(), Nothing)
            End If

            ' Advanced only when the row was saved; otherwise polling stops, and the next start asks for that page again.
            If Salvo = "Ok!" Then
                ultNSUCon = RetornoConsulta.ultNSU
            Else
                pausar = True
            End If
            ' A response with indCont = 0 is saved, then ends polling as a pause does.
            If RetornoConsulta.indCont = 0 Then pausar = True
            '_____________________________________________

        Loop
    End Function
    ''' <summary>
    ''' Returns "Ok!" on success, or the exception message on failure, which makes ConsultaNFE
    ''' pause. VB compares a String with Nothing as an empty string, so both Nothing and "" become
    ''' "*".
    ''' </summary>
    Public Function SaveRow() As String

        If d0 = Nothing Then d0 = "*"
        If d1 = Nothing Then d1 = "*"
        If d2 = Nothing Then d2 = "*"
        If d3 = Nothing Then d3 = "*"
        If d4 = Nothing Then d4 = "*"
        If d5 = Nothing Then d5 = "*"
        If d6 = Nothing Then d6 = "*"
        If d7 = Nothing Then d7 = "*"
        If d8 = Nothing Then d8 = "*"
        If d9 = Nothing Then d9 = "*"
        If d10 = Nothing Then d10 = "*"
        If d11 = Nothing Then d11 = "*"
        If d12 = Nothing Then d12 = "*"
        If d13 = Nothing Then d13 = "*"
        If d14 = Nothing Then d14 = "*"
        If d15 = Nothing Then d15 = "*"
        If d16 = Nothing Then d16 = "*"

        Try

            ' Columns are filled by position, so their order must stay the same as in
            ' OpenOrCreateDB.
            dr = dt.NewRow
            dr(0) = d0
            dr(1) = d1
            dr(2) = d2
            dr(3) = d3
            dr(4) = d4
            dr(5) = d5
            dr(6) = d6
            dr(7) = d7
            dr(8) = d8
            dr(9) = d9
            dr(10) = d10
            dr(11) = d11
            dr(12) = d12
            dr(13) = d13
            dr(14) = d14
            dr(15) = d15
            dr(16) = d16
            dr(17) = Now
            dt.Rows.Add(dr)

            ' Rewrites the whole file on every row. If this throws, the row stays in dt even
            ' though the file was not updated.
            ds.WriteXml(Diretorio)
            Return "Ok!"

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''Datagrid

    Public Function iQuery(ByVal Coluna As String, ByVal PalavraChave As String, ByVal Data As Object)
        Try
            dt = ds.Tables("PelteRioManifest")
            dv = dt.DefaultView
            dv.RowFilter = String.Format(Coluna & " LIKE '%{0}%'", If(PalavraChave, "").Replace("'", "''"))
            Data.DataSource = dv
        Catch ex2 As Exception
        End Try
    End Function


    ''' <summary>
    ''' Loads Diretorio into a new DataSet. Only a missing file creates the 18-column table, and any
    ''' other error is shown in a message box and returns whatever dt held before.
    ''' </summary>
    Public Function OpenOrCreateDB() As DataTable
        Try
            ds = New DataSet
            Try
                ds.ReadXml(Diretorio)
                ' If the file exists but has no PelteRioManifest table, dt becomes Nothing.
                dt = ds.Tables("PelteRioManifest")
            Catch e As IO.FileNotFoundException
                dt = New DataTable("PelteRioManifest")
                dt.Columns.Add("chNFE")
                dt.Columns.Add("CNPJ")
                dt.Columns.Add("IE")
                dt.Columns.Add("msgResultado")
                dt.Columns.Add("tpAmb")
                dt.Columns.Add("CSiteConfig")
                dt.Columns.Add("CsiteNF")
                dt.Columns.Add("cStat")
                dt.Columns.Add("cUF")
                dt.Columns.Add("DtEmi")
                dt.Columns.Add("DescEvento")
                dt.Columns.Add("dhEvento")
                dt.Columns.Add("dhRecbto")
                dt.Columns.Add("dhResp")
                dt.Columns.Add("DigitalValue")
                dt.Columns.Add("UltNSU")
                dt.Columns.Add("xNome")
                dt.Columns.Add("DataBusca")
                ds.Tables.Add(dt)
            End Try

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return dt
    End Function

End Class
