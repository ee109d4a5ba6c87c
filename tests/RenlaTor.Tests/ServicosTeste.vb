Imports System.Net

''' <summary>
''' Correio, ping e impressão contra os serviços que stubs/iniciar põe no ar: o Smtp de substituição
''' em 127.0.0.1:587 (smtp.gmail.com no arquivo hosts), que guarda o que chega em /tmp/RenlaTor-correio,
''' e a impressora padrão do CUPS, a cups-pdf, que grava o PDF em ~/PDF.
''' </summary>
Public Class ServicosTeste
    Private Const Correio As String = "/tmp/RenlaTor-correio"

    <Fact> Public Sub EmailComAnexoChegaEEnderecoRuimDaFalso()
        ' The stand-in's certificate is self-made.
        ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
        Dim Assunto As String = "Relatorio " & Guid.NewGuid.ToString("N")
        Dim Anexo As String = IO.Path.Combine(IO.Path.GetTempPath(), "anexo.txt")
        IO.File.WriteAllText(Anexo, "conteudo do anexo")
        Assert.True(EnviarEmail("renlator@example.com", "RenlaTor1", "cliente@example.com", Assunto, "Segue o anexo.", Anexo))
        Dim Mensagem As String = IO.Directory.GetFiles(Correio).Select(Function(f) IO.File.ReadAllText(f)).Single(Function(t) t.Contains(Assunto))
        Assert.Contains("Segue o anexo.", Mensagem)
        Assert.Contains("anexo.txt", Mensagem)
        Assert.False(EnviarEmail("sem arroba", "RenlaTor1", "cliente@example.com", Assunto, "x"))
        Assert.False(EnviarEmail("renlator@example.com", "senha errada", "cliente@example.com", Assunto, "x"))
    End Sub

    <Fact> Public Sub PingERedeLocal()
        Assert.Equal(1, PingarIP("127.0.0.1"))
        Assert.Equal(3, PingarIP("nao-existe.invalid"))
        Assert.Matches("^\s*\d+\.\d+\.\d+\.\d+\s*$", GetIPLocal())
    End Sub

    <Fact> Public Sub ImpressaoDeUmaJanelaDaUmPDF()
        Dim PDFs As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim Antes As Integer = If(IO.Directory.Exists(PDFs), IO.Directory.GetFiles(PDFs).Length, 0)
        Using Janela As New Form With {.Size = New Size(200, 120)}
            Janela.Show()
            Esperar(Function() False, 1)
            PrintOBJETO(Janela)
        End Using
        Assert.True(IO.File.Exists(IO.Path.Combine(Pasta, "PrintTemp.PNG")))
        Esperar(Function() IO.Directory.Exists(PDFs) AndAlso IO.Directory.GetFiles(PDFs).Length > Antes, 30)
        Assert.True(IO.Directory.GetFiles(PDFs).Length > Antes)
    End Sub
End Class
