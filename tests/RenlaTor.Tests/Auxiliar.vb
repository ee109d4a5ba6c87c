Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' O que os testes partilham: o serviço NfeConsultaDest de substituição com os seus documentos, o
''' RenlaTor.ini ao lado do programa, a espera por uma condição e o fechamento das caixas de mensagem.
''' </summary>
Friend Module Auxiliar
    Friend ReadOnly Pasta As String = RenlaTor.My.Application.Info.DirectoryPath

    Friend Function PortaLivre() As Integer
        Dim Ouvinte As New TcpListener(IPAddress.Loopback, 0)
        Ouvinte.Start()
        PortaLivre = CType(Ouvinte.LocalEndpoint, IPEndPoint).Port
        Ouvinte.Stop()
    End Function

    ' Inicia o serviço com os documentos de NSU 1 a Quantos, um por página, e devolve o endereço.
    Friend Function IniciarServico(ByVal Quantos As Integer) As String
        Dim Arquivo As String = IO.Path.GetTempFileName()
        Dim Docs As New Text.StringBuilder("<docs xmlns=""http://www.portalfiscal.inf.br/nfe"">")
        For NSU As Integer = 1 To Quantos
            Docs.Append("<ret><resNFe NSU=""" & NSU & """><chNFe>3512000000000000000000550010000000" & NSU & "</chNFe><CNPJ>11222333000181</CNPJ>" &
                        "<xNome>Emitente " & NSU & "</xNome><IE>123</IE><dEmi>2012-05-0" & NSU & "</dEmi><digVal>abc=</digVal>" &
                        "<dhRecbto>2012-05-01T10:00:00</dhRecbto><cSitNFe>1</cSitNFe><cSitConf>0</cSitConf></resNFe></ret>")
        Next
        IO.File.WriteAllText(Arquivo, Docs.Append("</docs>").ToString)
        Dim Porta As Integer = PortaLivre()
        Dim Servico As New Threading.Thread(Sub() NfeConsultaDest.Main({Porta.ToString, Arquivo, "1"})) With {.IsBackground = True}
        Servico.Start()
        EsperarPorta(Porta)
        Return "http://127.0.0.1:" & Porta & "/"
    End Function

    Friend Sub EsperarPorta(ByVal Porta As Integer)
        Esperar(Function()
                    Try
                        Using Cliente As New TcpClient("127.0.0.1", Porta)
                        End Using
                        Return True
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function)
    End Sub

    ' Grava o RenlaTor.ini ao lado do programa, com o endereço do serviço e a tabela XML dada.
    Friend Sub EscreverIni(ByVal Endereco As String, ByVal Tabela As String)
        IO.File.WriteAllText(IO.Path.Combine(Pasta, "RenlaTor.ini"),
            "[RenlaTor]" & vbLf & "UF=SP" & vbLf & "cUF=35" & vbLf & "CNPJ=11222333000181" & vbLf & "Ambiente=2" & vbLf &
            "indNFe=0" & vbLf & "indEmi=0" & vbLf & "Diretorio=" & Tabela & vbLf & "Certificado=" & vbLf &
            "[WsUrls]" & vbLf & "AN_2=" & Endereco & vbLf)
    End Sub

    Friend Function NovaConsulta(ByVal Endereco As String) As RenlaTorDest
        Dim Tabela As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".xml")
        EscreverIni(Endereco, Tabela)
        Dim Dest As New RenlaTorDest With {.iUF = "SP", .iUFCod = "35", .iCNPJ = "11222333000181", .iAmbiente = "2", .iIndNFE = "0", .iindEMI = "0", .Diretorio = Tabela}
        Dest.OpenOrCreateDB()
        Return Dest
    End Function

    Friend Sub Esperar(ByVal Condicao As Func(Of Boolean), Optional ByVal Segundos As Integer = 20)
        Dim Limite As DateTime = DateTime.Now.AddSeconds(Segundos)
        While Not Condicao() AndAlso DateTime.Now < Limite
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
    End Sub

    ' Executa a ação fechando cada caixa de mensagem que ela abrir; devolve quantas foram abertas.
    Friend Function ContarMensagens(ByVal Acao As Action) As Integer
        Dim Abertas As Integer = 0
        Using Relogio As New Timer With {.Interval = 200}
            AddHandler Relogio.Tick, Sub()
                                         For Each Janela As Form In Application.OpenForms.Cast(Of Form).ToList()
                                             If Janela.Modal Then
                                                 Abertas += 1
                                                 Janela.Close()
                                             End If
                                         Next
                                     End Sub
            Relogio.Start()
            Acao()
        End Using
        Return Abertas
    End Function
End Module
