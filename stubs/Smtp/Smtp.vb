' Stand-in for the SMTP submission server that EnviarEmail calls (smtp.gmail.com, port 587), which
' can't be reached here: a small server on 127.0.0.1 with STARTTLS on a self-made certificate and
' AUTH LOGIN for the one user and password it is given, keeping each message that arrives as an
' .eml file in a mailbox folder. The run points smtp.gmail.com at 127.0.0.1 in the hosts file.
' Uso: Smtp <porta> <certificado .pfx sem senha> <pasta do correio> <usuário> <senha>
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Module Smtp
    Public Sub Main(ByVal args() As String)
        Dim Certificado As New X509Certificate2(args(1), "")
        Directory.CreateDirectory(args(2))
        Dim Ouvinte As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Ouvinte.Start()
        Console.WriteLine("Smtp em 127.0.0.1:" & args(0))
        Do
            Dim Cliente As TcpClient = Ouvinte.AcceptTcpClient()
            Call New Threading.Thread(Sub() Atender(Cliente, Certificado, args(2), args(3), args(4))) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Atender(ByVal Cliente As TcpClient, ByVal Certificado As X509Certificate2, ByVal Pasta As String, ByVal Usuario As String, ByVal Senha As String)
        Try
            Dim Rede As Stream = Cliente.GetStream()
            Dim Leitor As New StreamReader(Rede, Encoding.ASCII)
            Dim Seguro, Autenticado As Boolean
            Dim Mensagem As StringBuilder = Nothing
            Dim Responder = Sub(Linha As String)
                                Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Linha & vbCrLf)
                                Rede.Write(Bytes, 0, Bytes.Length)
                            End Sub
            Dim Base64 = Function(Linha As String) Encoding.UTF8.GetString(Convert.FromBase64String(Linha))
            Responder("220 localhost ESMTP")
            Do
                Dim Linha As String = Leitor.ReadLine()
                If Linha Is Nothing Then Exit Do
                Select Case Linha.Split(" "c)(0).ToUpper
                    Case "EHLO", "HELO"
                        Responder("250-localhost" & vbCrLf & If(Seguro, "250 AUTH LOGIN", "250 STARTTLS"))
                    Case "STARTTLS"
                        Responder("220 Ready to start TLS")
                        Dim Ssl As New SslStream(Rede)
                        Ssl.AuthenticateAsServer(Certificado)
                        Rede = Ssl
                        Leitor = New StreamReader(Rede, Encoding.ASCII)
                        Seguro = True
                    ' Any argument to AUTH, a named mechanism or an initial response, is ignored
                    ' and the LOGIN prompts always follow, where an SMTP server answers the
                    ' mechanism named.
                    Case "AUTH"
                        Responder("334 VXNlcm5hbWU6")
                        Dim Nome As String = Base64(Leitor.ReadLine())
                        Responder("334 UGFzc3dvcmQ6")
                        Autenticado = Seguro AndAlso Nome = Usuario AndAlso Base64(Leitor.ReadLine()) = Senha
                        Responder(If(Autenticado, "235 2.7.0 Authentication successful", "535 5.7.8 Authentication credentials invalid"))
                    Case "MAIL"
                        If Autenticado Then Mensagem = New StringBuilder
                        Responder(If(Autenticado, "250 OK", "530 5.7.0 Authentication required"))
                    Case "RCPT"
                        Responder(If(Mensagem Is Nothing, "503 5.5.1 Need MAIL command", "250 OK"))
                    ' DATA is not checked against RCPT; with no MAIL under way Mensagem is Nothing
                    ' and the session ends on the exception, where an SMTP server replies 503.
                    Case "DATA"
                        Responder("354 End data with <CR><LF>.<CR><LF>")
                        Do
                            Linha = Leitor.ReadLine()
                            If Linha Is Nothing OrElse Linha = "." Then Exit Do
                            Mensagem.AppendLine(If(Linha.StartsWith(".."), Linha.Substring(1), Linha))
                        Loop
                        File.WriteAllText(Path.Combine(Pasta, Guid.NewGuid.ToString("N") & ".eml"), Mensagem.ToString)
                        Mensagem = Nothing
                        Responder("250 OK")
                    Case "RSET", "NOOP"
                        Responder("250 OK")
                    Case "QUIT"
                        Responder("221 Bye")
                        Exit Do
                    Case Else
                        Responder("502 5.5.2 Command not recognized")
                End Select
            Loop
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        Finally
            Cliente.Close()
        End Try
    End Sub
End Module
