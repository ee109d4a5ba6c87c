Imports System.Data.SqlClient

''' <summary>
''' Os auxiliares de SQL Server contra o SqlServidor de substituição, que roda sobre o MariaDB local
''' com o usuário sa (senha RenlaTor1) e a base DBTELLETIA que o .ci/run prepara.
''' </summary>
Public Class SqlServidorTeste
    Private Const Usuario As String = "sa", Senha As String = "RenlaTor1"
    ''' <summary>
    ''' Being Shared, the server starts once for the class, and every test instance uses the same
    ''' port.
    ''' </summary>
    Private Shared ReadOnly Porta As Integer = IniciarSqlServidor()
    ''' <summary>
    ''' Each instance creates its own table with a random eight-character suffix, so tests in the
    ''' shared database never touch each other's rows.
    ''' </summary>
    Private ReadOnly Tabela As String = "Clientes" & Guid.NewGuid.ToString("N").Substring(0, 8)
    ''' <summary>
    ''' In SqlClient, host,port selects the TCP port.
    ''' </summary>
    Private ReadOnly Servidor As String = "Data Source=127.0.0.1," & Porta & ";User ID=" & Usuario & ";PWD=" & Senha & ";Initial Catalog=DBTELLETIA"

    Private Shared Function IniciarSqlServidor() As Integer
        Dim Porta As Integer = PortaLivre()
        ' A background thread keeps the server from holding the test process open; EsperarPorta
        ' then blocks until it accepts connections, for up to twenty seconds.
        Call New Threading.Thread(Sub() SqlServidor.Main({Porta.ToString})) With {.IsBackground = True}.Start()
        EsperarPorta(Porta)
        Return Porta
    End Function

    Public Sub New()
        ' IPSQL is the address the WGET_ helpers connect to; it is set for each instance because
        ' one test adds pool options to it.
        IPSQL = "127.0.0.1," & Porta
        ' Off Windows, the C:\ paths that the helpers log to stand for a folder named C: in the working folder.
        IO.Directory.CreateDirectory("C:")
        Using Conexao As New SqlConnection(Servidor)
            Conexao.Open()
            ' A single batch creates the table and its one row, Ana/Recife, which every test
            ' starts from.
            Call New SqlCommand("CREATE TABLE " & Tabela & " (Nome VARCHAR(50), Cidade VARCHAR(50)); INSERT " & Tabela & " VALUES ('Ana', 'Recife')", Conexao).ExecuteNonQuery()
        End Using
    End Sub

    Private Function Linhas(ByVal Grade As DataGridView) As List(Of String)
        ' Each row becomes first column/second column, so the column order shows, and a DBNull
        ' becomes empty through ToString, which gives Ana/.
        Return CType(Grade.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & "/" & r(1).ToString).ToList
    End Function

    <Fact> Public Sub ConsultasEnchemAGrade()
        Dim Grade As New DataGridView
        SQL_MULTI_TABLE("SELECT Nome, Cidade FROM " & Tabela, Grade, Servidor)
        Assert.Equal({"Ana/Recife"}, Linhas(Grade))
        CriarTabela("SELECT Cidade, Nome FROM " & Tabela, Grade, "", Servidor)
        ' The swapped result shows the grid takes the query's column order.
        Assert.Equal({"Recife/Ana"}, Linhas(Grade))
        CriarTabelaDGV("SELECT Nome, NULL FROM " & Tabela, Grade, New SqlConnection(Servidor))
        Assert.Equal({"Ana/"}, Linhas(Grade))
        ' WGET_CRIARTABELA_SQL reads its connection string from a DataAsset file in the working
        ' folder.
        IO.File.WriteAllText("DataAsset", Servidor)
        WGET_CRIARTABELA_SQL("SELECT Nome, Cidade FROM " & Tabela, Grade, Usuario, Senha, "PARAM")
        Assert.Equal({"Ana/Recife"}, Linhas(Grade))
    End Sub

    <Fact> Public Sub InsereAtualizaEApagaLinhas()
        Dim Grade As New DataGridView
        ' The value string holds the inner quote, comma and quote, so once the helper wraps it in
        ' single quotes it yields two literals, Rui and Natal.
        WGET_INSERT_SQL(Tabela, "Nome, Cidade", "Rui','Natal", Usuario, Senha)
        WGET_UPDATE_SQL(Tabela, "Cidade = 'Olinda'", "Nome", "Ana", Usuario, Senha)
        ' R% removes Rui and keeps Ana, so the value is matched as a pattern and not by equality.
        WGET_DELETE_SQL(Tabela, "Nome", "R%", Usuario, Senha)
        SQL_MULTI_TABLE("SELECT Nome, Cidade FROM " & Tabela, Grade, Servidor)
        Assert.Equal({"Ana/Olinda"}, Linhas(Grade))
        ' UPDATEtoSQL and DELETEtoSQL receive an unopened connection.
        UPDATEtoSQL(Tabela, "Cidade = 'Natal'", "Nome", "Ana", New SqlConnection(Servidor))
        SQL_MULTI_TABLE("SELECT Nome, Cidade FROM " & Tabela, Grade, Servidor)
        Assert.Equal({"Ana/Natal"}, Linhas(Grade))
        DELETEtoSQL(Tabela, "Nome", "Ana", New SqlConnection(Servidor))
        SQL_MULTI_TABLE("SELECT Nome, Cidade FROM " & Tabela, Grade, Servidor)
        Assert.Empty(Linhas(Grade))
    End Sub

    <Fact> Public Sub SemGravarOLogEComUmaSoConexaoOsComandosSeguem()
        ' Sem a pasta C: (como a raiz para um usuário comum), o log não se grava e o comando corre assim mesmo.
        IO.Directory.Delete("C:", True)
        ' Com uma só conexão no pool, o segundo UPDATE só corre se o primeiro fechou a sua.
        IPSQL = "127.0.0.1," & Porta & ";Max Pool Size=1;Connect Timeout=3"
        ' With one pooled connection and a three-second timeout, a connection left open by the
        ' first update would make the second one fail. No message box means both ran.
        Assert.Equal(0, ContarMensagens(Sub()
                                            WGET_UPDATE_SQL(Tabela, "Cidade = 'Olinda'", "Nome", "Ana", Usuario, Senha)
                                            WGET_UPDATE_SQL(Tabela, "Nome = 'Bia'", "Nome", "Ana", Usuario, Senha)
                                        End Sub))
        Dim Grade As New DataGridView
        IO.File.WriteAllText("DataAsset", Servidor)
        WGET_CRIARTABELA_SQL("SELECT Nome, Cidade FROM " & Tabela, Grade, Usuario, Senha, "PARAM")
        ' Both updates took effect: the city changed first, then the name.
        Assert.Equal({"Bia/Olinda"}, Linhas(Grade))
    End Sub

    <Fact> Public Sub ComandoRecusadoSegueOCaminhoDeErro()
        Dim Grade As New DataGridView
        SQL_MULTI_TABLE("SELECT * FROM Inexistente", Grade, Servidor)
        ' A refused SELECT leaves the grid on an empty, column-less table, just as with Access.
        Assert.Equal(0, CType(Grade.DataSource, DataTable).Columns.Count)
        Assert.Equal(1, ContarMensagens(Sub() WGET_INSERT_SQL("Inexistente", "Nome", "Rui", Usuario, Senha)))
        Assert.Equal(1, ContarMensagens(Sub() WGET_UPDATE_SQL("Inexistente", "Nome = 'x'", "Nome", "Rui", Usuario, Senha)))
        Assert.Equal(1, ContarMensagens(Sub() WGET_DELETE_SQL("Inexistente", "Nome", "Rui", Usuario, Senha)))
        Assert.Equal(1, ContarMensagens(Sub() CriarTabelaDGV("SELECT * FROM Inexistente", Grade, New SqlConnection(Servidor))))
        ' A wrong password takes the same error path as a bad command and shows one message box.
        Assert.Equal(1, ContarMensagens(Sub() WGET_INSERT_SQL(Tabela, "Nome", "Rui", Usuario, "senha errada")))
    End Sub
End Class
