Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Drives RenlaTorDest directly against the local service; NovaConsulta gives each test its own
''' table file in the temp folder and its own RenlaTor.ini.
''' </summary>
Public Class RenlaTorDestTeste

    ''' <summary>
    ''' Reads the table file from disk, so the checks see what was saved and not only the in-memory
    ''' table; the rows live in a table named PelteRioManifest.
    ''' </summary>
    Private Shared Function Linhas(ByVal Tabela As String, ByVal Coluna As String) As List(Of String)
        Dim Ds As New DataSet
        Ds.ReadXml(Tabela)
        Return Ds.Tables("PelteRioManifest").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(Coluna))).ToList()
    End Function

    <Fact> Public Sub ConsultaGuardaCadaPaginaEmOrdemEPara()
        Dim Dest As RenlaTorDest = NovaConsulta(IniciarServico(3))
        Dest.PushONOFF()
        Esperar(Function() Dest.dt.Rows.Count >= 3)
        ' Three rows in memory don't yet mean the last page is on disk, so the test waits one more
        ' second before reading the file.
        Threading.Thread.Sleep(1000)
        Assert.Equal({"1", "2", "3"}, Linhas(Dest.Diretorio, "UltNSU"))
        Assert.Equal("Emitente 3", Linhas(Dest.Diretorio, "xNome")(2))
        ' Each stored page carries status 138.
        Assert.Equal({"138", "138", "138"}, Linhas(Dest.Diretorio, "cStat"))
    End Sub

    <Fact> Public Sub PaginaQueNaoSeGuardaEPedidaDeNovo()
        ' Antes de abrir a tabela a primeira página não se guarda: a consulta para e volta a pedi-la.
        Dim Dest As RenlaTorDest = NovaConsulta(IniciarServico(3))
        ' With no table, the first page has nowhere to be stored.
        Dest.dt = Nothing
        Dest.Pausar1 = False
        Dest.ConsultaNFE()
        Assert.Equal("PARADO", Dest.oSituation)
        Dest.OpenOrCreateDB()
        Dest.Pausar1 = False
        Dest.ConsultaNFE()
        ' The retry starts again from NSU 1, and all three documents appear exactly once, so the
        ' page that failed was not skipped.
        Assert.Equal({"1", "2", "3"}, Linhas(Dest.Diretorio, "UltNSU"))
    End Sub

    <Fact> Public Sub PesquisaFiltraAGradePorColunaEPalavra()
        Dim Dest As RenlaTorDest = NovaConsulta(IniciarServico(3))
        Dest.Pausar1 = False
        Dest.ConsultaNFE()
        Dim Grade As New DataGridView
        ' iQuery binds the grid to a DataView filtered on the given column and word.
        Dest.iQuery("xNome", "Emitente 2", Grade)
        Assert.Equal({"2"}, CType(Grade.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CStr(r("UltNSU"))))
        Dest.iQuery("xNome", "", Grade)
        ' An empty word removes the filter, so all three rows come back.
        Assert.Equal(3, CType(Grade.DataSource, DataView).Count)
    End Sub

    <Fact> Public Sub SemServicoOuCertificadoAConsultaParaComOErroNaLinha()
        Dim Dest As RenlaTorDest = NovaConsulta("http://127.0.0.1:" & PortaLivre() & "/")
        ' With Pausar1 set, ConsultaNFE stops before any request, so no table file is written.
        Dest.Pausar1 = True
        Dest.ConsultaNFE()
        Assert.Equal("PARADO", Dest.oSituation)
        Assert.False(IO.File.Exists(Dest.Diretorio))

        Dest.Pausar1 = False
        Dest.ConsultaNFE()
        ' Nothing listens on a port PortaLivre has released, so the failure is written to
        ' msgResultado of the only row.
        Dim Erro As String = Linhas(Dest.Diretorio, "msgResultado").Single
        Assert.NotEqual("*", Erro)

        Dest = NovaConsulta(IniciarServico(1))
        ' A serial number that is not in the store is recorded in msgResultado with that serial.
        Dest.SetCertificadoNRS("0BADC0DE")
        Try
            Dest.Pausar1 = False
            Dest.ConsultaNFE()
        Finally
            ' Clearing the serial in Finally keeps it from reaching later consultations even if
            ' the call throws.
            Dest.SetCertificadoNRS("")
        End Try
        Assert.Equal("Certificado 0BADC0DE não encontrado", Linhas(Dest.Diretorio, "msgResultado").Single)

        ' Com o certificado no repositório "My" do usuário (o do Smtp de substituição), a consulta segue.
        Dim Certificado As New X509Certificate2("/tmp/RenlaTor-smtp.crt")
        Dim Repositorio As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Repositorio.Open(OpenFlags.ReadWrite)
        Repositorio.Add(Certificado)
        Dest = NovaConsulta(IniciarServico(1))
        Try
            Dest.SetCertificadoNRS(Certificado.SerialNumber)
            Dest.Pausar1 = False
            Dest.ConsultaNFE()
        Finally
            Dest.SetCertificadoNRS("")
            Repositorio.Remove(Certificado)
            Repositorio.Close()
        End Try
        Assert.Equal("138", Linhas(Dest.Diretorio, "cStat").Single)
    End Sub
End Class
