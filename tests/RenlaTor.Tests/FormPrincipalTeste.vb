''' <summary>
''' Runs the main form against a local service that serves three documents. Clicking the on/off
''' button must change its caption to Parar and fill the grid in NSU order. Every RowChanged on the
''' query's table must then fire on the test's own thread. That holds only because a Windows Forms
''' synchronization context is installed before the form exists.
''' </summary>
Public Class FormPrincipalTeste
    <Fact> Public Sub BotaoIniciaAConsultaEOsDocumentosChegamAGrade()
        EscreverIni(IniciarServico(3), IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".xml"))
        ' Como no Application.Run, a janela vive numa thread com o contexto do Windows Forms.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Using Janela As New FormPrincipal
            Janela.Show()
            Dim Threads As New List(Of Integer)
            AddHandler Janela.Consulta.dt.RowChanged, Sub() Threads.Add(Threading.Thread.CurrentThread.ManagedThreadId)
            Janela.BotaoONOFF.PerformClick()
            Assert.Equal("Parar", Janela.BotaoONOFF.Text)
            Esperar(Function() Janela.Grade.Rows.Count >= 3)
            Assert.Equal(3, Janela.Grade.Rows.Count)
            Assert.Equal("Emitente 1", Janela.Grade.Rows(0).Cells("xNome").Value)
            Assert.All(Threads, Sub(Id) Assert.Equal(Threading.Thread.CurrentThread.ManagedThreadId, Id))
        End Using
    End Sub
End Class
