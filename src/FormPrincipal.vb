''' <summary>
''' Janela principal: lê o RenlaTor.ini ao lado do programa para um RenlaTorDest, abre a tabela XML e
''' a mostra na grade. O botão liga e desliga a consulta; a coluna escolhida e o texto filtram a grade.
''' </summary>
Public Class FormPrincipal
    Inherits Form

    ''' <summary>
    ''' Shared by all handlers: Load fills its settings and opens its table, the button toggles it,
    ''' Pesquisar queries it and the timer reads its status.
    ''' </summary>
    Friend Consulta As New RenlaTorDest
    Friend WithEvents BotaoONOFF As New Button With {.Text = "Iniciar"}
    Friend WithEvents CmbColuna As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents TxtPesquisa As New TextBox With {.Width = 200}
    Friend WithEvents Relogio As New Timer With {.Interval = 500}
    Friend Grade As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
    Friend LblSituacao As New Label With {.Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "RenlaTor"
        Size = New Size(900, 500)
        Dim Barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 32}
        Barra.Controls.AddRange({BotaoONOFF, CmbColuna, TxtPesquisa})
        ' Grade goes in first so it is docked last, and Fill takes only the space left between
        ' Barra at the top and LblSituacao at the bottom.
        Controls.AddRange({Grade, Barra, LblSituacao})
    End Sub

    Private Sub FormPrincipal_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim Ini As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "RenlaTor.ini")
        Consulta.iUF = INI_Ler(Ini, "RenlaTor", "UF").Trim
        Consulta.iUFCod = INI_Ler(Ini, "RenlaTor", "cUF").Trim
        Consulta.iCNPJ = INI_Ler(Ini, "RenlaTor", "CNPJ").Trim
        Consulta.iAmbiente = INI_Ler(Ini, "RenlaTor", "Ambiente").Trim
        Consulta.iIndNFE = INI_Ler(Ini, "RenlaTor", "indNFe").Trim
        Consulta.iindEMI = INI_Ler(Ini, "RenlaTor", "indEmi").Trim
        ' A relative Diretorio is taken under the program's folder; an absolute one replaces it,
        ' as Path.Combine keeps the second path when it is rooted.
        Consulta.Diretorio = IO.Path.Combine(My.Application.Info.DirectoryPath, INI_Ler(Ini, "RenlaTor", "Diretorio").Trim)
        Consulta.SetCertificadoNRS(INI_Ler(Ini, "RenlaTor", "Certificado").Trim)
        Consulta.OpenOrCreateDB()
        For Each Coluna As DataColumn In Consulta.dt.Columns
            CmbColuna.Items.Add(Coluna.ColumnName)
        Next
        ' Setting SelectedIndex raises SelectedIndexChanged, so Pesquisar fills the grid once here
        ' with an empty search text; a table with no columns makes this line throw.
        CmbColuna.SelectedIndex = 0
        Relogio.Start()
    End Sub

    Private Sub BotaoONOFF_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BotaoONOFF.Click
        Consulta.PushONOFF()
        BotaoONOFF.Text = If(Consulta.pausar, "Iniciar", "Parar")
    End Sub

    ''' <summary>
    ''' Both a new column choice and each keystroke rerun iQuery on the grid.
    ''' </summary>
    Private Sub Pesquisar(ByVal sender As Object, ByVal e As EventArgs) Handles CmbColuna.SelectedIndexChanged, TxtPesquisa.TextChanged
        Consulta.iQuery(CmbColuna.Text, TxtPesquisa.Text, Grade)
    End Sub

    Private Sub Relogio_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Relogio.Tick
        LblSituacao.Text = Consulta.oSituation & "   " & Consulta.oCount
        BotaoONOFF.Text = If(Consulta.pausar, "Iniciar", "Parar")
    End Sub
End Class
