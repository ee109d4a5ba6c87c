Imports System.Xml.Serialization

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own empty folder under the
''' temp folder and never sees another test's files.
''' </summary>
Public Class BBMASTERTeste
    Private ReadOnly Temp As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName

    <Fact> Public Sub LicensaLeOStatusDaPlacaEFaltandoOArquivoFalha()
        ' Off Windows, Licensa's C:\ path stands for a folder named C: in the working folder.
        Dim Arquivo As String = IO.Path.GetFullPath("C:\" & GetPlacaMaeID.Replace("/", "").Replace("\", "").Trim & ".xml")
        ' The folder must exist before the FileStream can create the file inside it.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Arquivo))
        Using Saida As New IO.FileStream(Arquivo, IO.FileMode.Create)
            ' Writes the status file where Licensa looks for it, named after the board id with any
            ' slashes removed.
            Call New XmlSerializer(GetType(StatusXML)).Serialize(Saida, New StatusXML With {.oNOME = "Cliente", .iSTATUS = "ATIVO"})
        End Using
        ' Licensa reads the file back into a StatusXML, so the two fields must come back as they
        ' were written.
        Dim Status As StatusXML = New Licensa().GetOBJETO_statusxml()
        Assert.Equal("Cliente", Status.oNOME)
        Assert.Equal("ATIVO", Status.iSTATUS)
        IO.File.Delete(Arquivo)
        ' Once the file is gone, a second read must raise an IOException; ThrowsAny also accepts
        ' subclasses such as FileNotFoundException.
        Assert.ThrowsAny(Of IO.IOException)(Function() New Licensa().GetOBJETO_statusxml())
    End Sub

    <Fact> Public Sub IniGravaELeChavesPorSecao()
        Dim Ini As String = IO.Path.Combine(Temp, "teste.ini")
        ' Reading a key from a file that doesn't exist yet gives an empty string, not an
        ' exception.
        Assert.Equal("", INI_Ler(Ini, "Banco", "Servidor"))
        INI_Escrever(Ini, "Banco", "Servidor", "127.0.0.1", Temp)
        INI_Escrever(Ini, "Banco", "Porta", "1433", Temp)
        ' Writing an existing key again replaces its value, so the read below sees localhost and
        ' not the first address.
        INI_Escrever(Ini, "Banco", "Servidor", "localhost", Temp)
        Assert.Equal("localhost", INI_Ler(Ini, "Banco", "Servidor").Trim)
        Assert.Equal("1433", INI_Ler(Ini, "Banco", "Porta").Trim)
        Assert.Equal("", INI_Ler(Ini, "Outra", "Porta"))
        ' Uma chave nova entra na sua seção mesmo com outra depois; nem outra seção nem um prefixo respondem por ela.
        INI_Escrever(Ini, "Outra", "Senha", "segredo", Temp)
        INI_Escrever(Ini, "Banco", "Port", "1", Temp)
        Assert.Equal("", INI_Ler(Ini, "Outra", "Port"))
        Assert.Equal("1", INI_Ler(Ini, "Banco", "Port").Trim)
        Assert.Equal("1433", INI_Ler(Ini, "Banco", "Porta").Trim)
        Assert.Equal("", INI_Ler(Ini, "Banco", "Senha"))
    End Sub

    <Fact> Public Sub CNPJValidaOsDigitos()
        Assert.True(IsCNPJ("11222333000181"))
        ' Only the last check digit changes here, which is enough to fail the check.
        Assert.False(IsCNPJ("11222333000182"))
        ' Thirteen digits are rejected on length alone.
        Assert.False(IsCNPJ("1122233300018"))
        ' A letter in place of a digit is rejected too.
        Assert.False(IsCNPJ("1122233300018A"))
    End Sub

    <Fact> Public Sub ExcelExportadoEImportadoDaAsLinhasDaGrade()
        ' Without AllowUserToAddRows off, the empty new-row placeholder would also reach the
        ' sheet; with it off, exactly the two rows added below are exported.
        Dim Grade As New DataGridView With {.AllowUserToAddRows = False}
        Grade.Columns.Add("Nome", "Nome")
        Grade.Columns.Add("Cidade", "Cidade")
        Grade.Rows.Add("Ana", "Recife")
        Grade.Rows.Add("Rui", "Natal")
        Dim Arquivo As String = IO.Path.Combine(Temp, "grade.xls")
        ' The export reports success in one message box, which ContarMensagens closes and counts.
        Assert.Equal(1, ContarMensagens(Sub() ExportToExcel(Grade, xlsOption.xlsSaveAs, Arquivo)))
        Dim Tabela As DataTable = ImportarExcel(Arquivo, "Planilha1").Tables("Planilha1")
        Assert.Equal({"Nome", "Cidade"}, Tabela.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' Row 1 is the second grid row, so the header line became the column names and not a data
        ' row.
        Assert.Equal("Natal", Tabela.Rows(1)("Cidade"))
        ' A missing file is reported in exactly one message box instead of raising an exception.
        Assert.Equal(1, ContarMensagens(Sub() ImportarExcel(IO.Path.Combine(Temp, "falta.xls"), "Planilha1")))
        ' Aberta no Excel, a pasta vai para um arquivo na pasta temporária.
        Dim Abertas = Function() IO.Directory.GetFiles(IO.Path.GetTempPath(), "Pasta*.xls").Length
        Dim Antes As Integer = Abertas()
        AbrirEXCEL(Grade)
        ' Each call to AbrirEXCEL must add exactly one Pasta*.xls file to the temp folder.
        Assert.Equal(Antes + 1, Abertas())
    End Sub

    <Fact> Public Sub AccessEnchaAGradeEUmComandoRuimDeixaAVazia()
        Dim Base As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & IO.Path.Combine(Temp, "Base.accdb")
        Dim Grade As New DataGridView
        ' CriarTabela runs any statement, so the table is created and filled through the same
        ' helper that queries it.
        CriarTabela("CREATE TABLE Clientes (Nome TEXT, Cidade TEXT)", Grade, "", Base)
        CriarTabela("INSERT INTO Clientes VALUES ('Ana', 'Recife')", Grade, "", Base)
        CriarTabela("SELECT * FROM Clientes", Grade, "", Base)
        Assert.Equal("Recife", CType(Grade.DataSource, DataTable).Rows(0)("Cidade"))
        ' A failing SELECT leaves the grid bound to an empty DataTable with no columns rather than
        ' throwing.
        CriarTabela("SELECT * FROM Inexistente", Grade, "", Base)
        Assert.Equal(0, CType(Grade.DataSource, DataTable).Columns.Count)
        ' CriarTabelaAccess takes its connection string from the DataAsset file beside the
        ' program.
        IO.File.WriteAllText(IO.Path.Combine(Pasta, "DataAsset"), Base)
        ' Zero message boxes shows the query went down the success path.
        Assert.Equal(0, ContarMensagens(Sub() CriarTabelaAccess("N", "SELECT Nome FROM Clientes", Grade, "")))
        Assert.Equal("Ana", CType(Grade.DataSource, DataTable).Rows(0)("Nome"))
    End Sub

    <Fact> Public Sub ImagemDeUmaJanelaMostradaNaoEVazia()
        Using Janela As New Form With {.Size = New Size(200, 120)}
            Janela.Controls.Add(New Button With {.Text = "Botão", .Size = New Size(120, 40), .BackColor = Color.Red})
            Janela.Show()
            ' The condition is never true, so this only pumps window messages for one second,
            ' which lets the form paint before the capture.
            Esperar(Function() False, 1)
            Dim Arquivo As String = IO.Path.Combine(Temp, "janela.png")
            SalvarImagem(Janela, Arquivo)
            Using Imagem As New Bitmap(Arquivo)
                ' Row 20 crosses the red button, which sits at the top-left corner and is 40
                ' pixels tall, so at least one pixel on that row must be exactly red.
                Assert.Contains(Enumerable.Range(0, Imagem.Width).Select(Function(x) Imagem.GetPixel(x, 20).ToArgb), Function(c) c = Color.Red.ToArgb)
            End Using
        End Using
    End Sub

    <Fact> Public Sub AuxiliaresDeTela()
        Dim Antes As String = "", Depois As String = ""
        ' The text is split at the separator, and the separator itself is left out of both halves.
        LeituraLETRAS("abc-def", "-", Antes, Depois)
        Assert.Equal(("abc", "def"), (Antes, Depois))

        Dim Painel As New Panel
        Painel.Controls.Add(New Panel With {.Name = "Dentro"})
        Painel.Controls(0).Controls.Add(New Button With {.Name = "Botao"})
        ' The button sits two levels down, so the search must descend into nested containers.
        Assert.Same(Painel.Controls(0).Controls(0), FindControl("Botao", Painel))
        Assert.Null(FindControl("Nenhum", Painel))

        PingPong(Painel)
        Assert.False(Painel.Visible)
        Assert.Equal(1, ContarMensagens(Sub() MSGERRO("Aviso", False)))

        For Each Nome As String In {"a.PNG", "b.PNG", "c.png", "d.txt"}
            Using Imagem As New Bitmap(4, 4)
                Imagem.Save(IO.Path.Combine(Temp, Nome))
            End Using
        Next
        ' Three of the four files count: d.txt is skipped, and both .PNG and .png are accepted, so
        ' the extension match ignores case.
        Assert.Equal(3, fillImlWithFilesFromDir(Temp).Images.Count)
    End Sub
End Class
