Public Class FormPrincipalTeste
    <Fact> Public Sub BotaoIniciaAConsultaEOsDocumentosChegamAGrade()
        EscreverIni(IniciarServico(3), IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".xml"))
        Using Janela As New FormPrincipal
            Janela.Show()
            Janela.BotaoONOFF.PerformClick()
            Assert.Equal("Parar", Janela.BotaoONOFF.Text)
            Esperar(Function() Janela.Grade.Rows.Count >= 3)
            Assert.Equal(3, Janela.Grade.Rows.Count)
            Assert.Equal("Emitente 1", Janela.Grade.Rows(0).Cells("xNome").Value)
        End Using
    End Sub
End Class
