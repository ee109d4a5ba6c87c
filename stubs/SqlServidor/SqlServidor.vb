' Stand-in for SQL Server, which can't be had here: a small TDS 7.4 listener on 127.0.0.1 for
' System.Data.SqlClient (port on the command line, 1433 by default). It answers PRELOGIN (no
' encryption) and LOGIN7, then runs each SQL batch, and each sp_executesql call with NVARCHAR
' parameters, on the local MariaDB through MySqlConnector, as the login's user, password and
' Initial Catalog. Result rows go back as NVARCHAR columns, row counts in DONE tokens, and what
' MariaDB rejects as TDS errors. Only what SqlClient needs for BBMASTER's calls.
' Uso: SqlServidor [porta]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports MySqlConnector

Public Module SqlServidor
    Private ReadOnly Unicode As Encoding = Encoding.Unicode
    Private ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34} ' Latin1_General_CI_AS

    Public Sub Main(ByVal args() As String)
        Dim Porta As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim Ouvinte As New TcpListener(IPAddress.Loopback, Porta)
        Ouvinte.Start()
        Console.WriteLine("SqlServidor em 127.0.0.1," & Porta)
        Do
            Dim Cliente As TcpClient = Ouvinte.AcceptTcpClient()
            Call New Threading.Thread(Sub() Atender(Cliente)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Atender(ByVal Cliente As TcpClient)
        Dim Banco As MySqlConnection = Nothing
        Try
            Using Rede As NetworkStream = Cliente.GetStream()
                Do
                    Dim Tipo As Byte
                    Dim Dados() As Byte = LerMensagem(Rede, Tipo)
                    If Dados Is Nothing Then Exit Do
                    Dim Resposta As New MemoryStream
                    Dim Saida As New BinaryWriter(Resposta)
                    ' A message of any other type, such as a transaction manager request, gets a
                    ' reply with no tokens, where SQL Server carries it out.
                    Select Case Tipo
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT, MARS
                            Saida.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7
                            Dim Usuario As String = Campo(Dados, 40, False)
                            Banco = New MySqlConnection(New MySqlConnectionStringBuilder With {
                                .Server = "127.0.0.1", .UserID = Usuario, .Password = Campo(Dados, 44, True), .Database = Campo(Dados, 68, False)}.ConnectionString)
                            Try
                                Banco.Open()
                                ' The login answers with a collation change and a fixed TDS 7.4
                                ' acknowledgement only, with none of the database, language or
                                ' packet size changes SQL Server sends.
                                Token(Saida, &HE3, New Byte() {7, 5}.Concat(Collation).Concat({0}).ToArray)
                                Token(Saida, &HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BVarChar("SqlServidor")).Concat({15, 0, 0, 0}).ToArray)
                                Done(Saida, &HFD, 0, 0)
                            Catch ex As MySqlException
                                Erro(Saida, 18456, "Login failed for user '" & Usuario & "'. " & ex.Message)
                                Done(Saida, &HFD, 2, 0)
                            End Try
                        Case &H1 ' SQL batch, after ALL_HEADERS
                            Dim Inicio As Integer = BitConverter.ToInt32(Dados, 0)
                            ' The batch text goes to MariaDB as it stands, so it must be SQL that
                            ' MariaDB accepts; no T-SQL is translated.
                            Executar(Banco, Unicode.GetString(Dados, Inicio, Dados.Length - Inicio), New List(Of (String, Object)), Saida, &HFD)
                        Case &H3 ' RPC
                            Dim Parametros = LerRPC(Dados)
                            If Parametros Is Nothing Then
                                Erro(Saida, 2812, "Only sp_executesql is served.")
                                Done(Saida, &HFE, 2, 0)
                            Else
                                ' The @params declarations are skipped; each value goes to MariaDB
                                ' as text under its own name.
                                Executar(Banco, CStr(Parametros(0).Item2), Parametros.Skip(2).ToList, Saida, &HFE)
                            End If
                        Case &H6 ' attention
                            Done(Saida, &HFD, &H20, 0)
                    End Select
                    Enviar(Rede, Resposta.ToArray)
                Loop
            End Using
        Catch ex As IOException
        Finally
            Banco?.Dispose()
            Cliente.Close()
        End Try
    End Sub

    ' Junta os pacotes de uma mensagem até o de status EOM; Nothing quando o cliente fecha.
    Private Function LerMensagem(ByVal Rede As Stream, ByRef Tipo As Byte) As Byte()
        Dim Mensagem As New MemoryStream
        Do
            Dim Cabecalho() As Byte = LerBytes(Rede, 8)
            If Cabecalho Is Nothing Then Return Nothing
            Tipo = Cabecalho(0)
            Dim Corpo() As Byte = LerBytes(Rede, (Cabecalho(2) * 256 + Cabecalho(3)) - 8)
            Mensagem.Write(Corpo, 0, Corpo.Length)
            If (Cabecalho(1) And 1) = 1 Then Return Mensagem.ToArray
        Loop
    End Function

    Private Function LerBytes(ByVal Rede As Stream, ByVal Quantos As Integer) As Byte()
        Dim Buffer(Quantos - 1) As Byte
        Dim Lidos As Integer = 0
        While Lidos < Quantos
            Dim n As Integer = Rede.Read(Buffer, Lidos, Quantos - Lidos)
            If n = 0 Then Return Nothing
            Lidos += n
        End While
        Return Buffer
    End Function

    Private Sub Enviar(ByVal Rede As Stream, ByVal Dados() As Byte)
        Dim Pacote As Byte = 1
        Dim Posicao As Integer = 0
        Do
            ' Packets are cut at 4096 bytes including the header, whatever packet size the LOGIN7
            ' asked for.
            Dim Tamanho As Integer = Math.Min(4088, Dados.Length - Posicao)
            Dim Fim As Boolean = Posicao + Tamanho = Dados.Length
            Rede.Write(New Byte() {4, If(Fim, 1, 0), CByte((Tamanho + 8) >> 8), CByte((Tamanho + 8) And &HFF), 0, 0, Pacote, 0}, 0, 8)
            Rede.Write(Dados, Posicao, Tamanho)
            Posicao += Tamanho
            Pacote = CByte((Pacote + 1) Mod 256)
            If Fim Then Exit Do
        Loop
    End Sub

    ' Texto do LOGIN7 no par offset/tamanho da posição dada; a senha vem embaralhada (nibbles trocados, xor A5).
    Private Function Campo(ByVal Dados() As Byte, ByVal Posicao As Integer, ByVal Senha As Boolean) As String
        Dim Bytes() As Byte = Dados.Skip(BitConverter.ToUInt16(Dados, Posicao)).Take(BitConverter.ToUInt16(Dados, Posicao + 2) * 2).ToArray
        If Senha Then Bytes = Bytes.Select(Function(b) CByte((((b Xor &HA5) << 4) And &HF0) Or ((b Xor &HA5) >> 4))).ToArray
        Return Unicode.GetString(Bytes)
    End Function

    ' Parâmetros de uma chamada a sp_executesql (@stmt, @params e os valores), ou Nothing para outra rotina.
    Private Function LerRPC(ByVal Dados() As Byte) As List(Of (String, Object))
        Dim p As Integer = BitConverter.ToInt32(Dados, 0)
        Dim Nome As Integer = BitConverter.ToUInt16(Dados, p)
        p += 2
        If Nome = &HFFFF Then
            If BitConverter.ToUInt16(Dados, p) <> 10 Then Return Nothing
            p += 2
        Else
            If Unicode.GetString(Dados, p, Nome * 2).ToLower <> "sp_executesql" Then Return Nothing
            p += Nome * 2
        End If
        p += 2
        Dim Parametros As New List(Of (String, Object))
        While p < Dados.Length
            Dim NomeParametro As String = Unicode.GetString(Dados, p + 1, Dados(p) * 2)
            p += 1 + Dados(p) * 2 + 1
            If Dados(p) <> &HE7 Then Throw New NotSupportedException("Only NVARCHAR parameters are served.")
            Dim Maximo As Integer = BitConverter.ToUInt16(Dados, p + 1)
            p += 3 + 5
            Dim Valor As New MemoryStream
            Dim Nulo As Boolean
            If Maximo = &HFFFF Then
                Nulo = BitConverter.ToUInt64(Dados, p) = UInt64.MaxValue
                p += 8
                Do Until Nulo
                    Dim Pedaco As Integer = BitConverter.ToInt32(Dados, p)
                    p += 4
                    If Pedaco = 0 Then Exit Do
                    Valor.Write(Dados, p, Pedaco)
                    p += Pedaco
                Loop
            Else
                Dim Tamanho As Integer = BitConverter.ToUInt16(Dados, p)
                Nulo = Tamanho = &HFFFF
                p += 2
                If Not Nulo Then Valor.Write(Dados, p, Tamanho) : p += Tamanho
            End If
            Parametros.Add((NomeParametro, If(Nulo, DBNull.Value, CObj(Unicode.GetString(Valor.ToArray)))))
        End While
        Return Parametros
    End Function

    Private Sub Executar(ByVal Banco As MySqlConnection, ByVal Sql As String, ByVal Parametros As List(Of (String, Object)), ByVal Saida As BinaryWriter, ByVal Fim As Byte)
        Try
            Using Comando As New MySqlCommand(Sql, Banco)
                For Each Parametro In Parametros
                    Comando.Parameters.AddWithValue(Parametro.Item1, Parametro.Item2)
                Next
                Using Leitor As MySqlDataReader = Comando.ExecuteReader()
                    Do
                        If Leitor.FieldCount > 0 Then
                            Saida.Write(CByte(&H81))
                            Saida.Write(CUShort(Leitor.FieldCount))
                            For c As Integer = 0 To Leitor.FieldCount - 1
                                Saida.Write(0UI)
                                Saida.Write(1US)
                                ' Every column is declared a nullable NVARCHAR(MAX) and each value
                                ' is sent as its invariant-culture text, where SQL Server sends
                                ' each column's own type.
                                Saida.Write(CByte(&HE7))
                                Saida.Write(&HFFFFUS)
                                Saida.Write(Collation)
                                Saida.Write(BVarChar(Leitor.GetName(c)))
                            Next
                            Dim Linhas As Integer = 0
                            While Leitor.Read()
                                Saida.Write(CByte(&HD1))
                                For c As Integer = 0 To Leitor.FieldCount - 1
                                    If Leitor.IsDBNull(c) Then
                                        Saida.Write(UInt64.MaxValue)
                                        Continue For
                                    End If
                                    Dim Valor() As Byte = Unicode.GetBytes(Convert.ToString(Leitor.GetValue(c), Globalization.CultureInfo.InvariantCulture))
                                    Saida.Write(CULng(Valor.Length))
                                    If Valor.Length > 0 Then Saida.Write(Valor.Length) : Saida.Write(Valor)
                                    Saida.Write(0)
                                Next
                                Linhas += 1
                            End While
                            Done(Saida, If(Fim = &HFE, &HFF, &HFD), &H11, Linhas)
                        End If
                    Loop While Leitor.NextResult()
                    Done(Saida, Fim, If(Leitor.RecordsAffected >= 0, &H10, 0), Math.Max(Leitor.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            Erro(Saida, If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000), ex.Message)
            Done(Saida, Fim, 2, 0)
        End Try
    End Sub

    Private Function BVarChar(ByVal Texto As String) As Byte()
        Return New Byte() {CByte(Texto.Length)}.Concat(Unicode.GetBytes(Texto)).ToArray
    End Function

    Private Sub Token(ByVal Saida As BinaryWriter, ByVal Tipo As Byte, ByVal Corpo() As Byte)
        Saida.Write(Tipo)
        Saida.Write(CUShort(Corpo.Length))
        Saida.Write(Corpo)
    End Sub

    Private Sub Erro(ByVal Saida As BinaryWriter, ByVal Numero As Integer, ByVal Mensagem As String)
        Token(Saida, &HAA, BitConverter.GetBytes(Numero).Concat({1, 16}).Concat(BitConverter.GetBytes(CUShort(Mensagem.Length))).
              Concat(Unicode.GetBytes(Mensagem)).Concat(BVarChar("SqlServidor")).Concat({0}).Concat(BitConverter.GetBytes(1)).ToArray)
    End Sub

    Private Sub Done(ByVal Saida As BinaryWriter, ByVal Tipo As Byte, ByVal Situacao As Integer, ByVal Linhas As Integer)
        Saida.Write(Tipo)
        Saida.Write(CUShort(Situacao))
        Saida.Write(0US)
        Saida.Write(CULng(Linhas))
    End Sub
End Module
