Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Management
Imports System.IO
Imports System.Drawing.Printing


''' <summary>
''' Shared helper routines for a Windows Forms application. They cover connection strings, INI file
''' reading and rewriting, screen capture and printing, Excel export and import, CNPJ check digits,
''' and data access against Access through OLE DB and SQL Server through SqlClient. Module fields
''' carry state between calls: `conexao` is replaced by the Access routines, `SERVIDOR` is
''' overwritten by the SQL grid loaders, and `img` must be filled by PrintOBJETO before Printout
''' raises PrintPage. CriarTabela routes a command to SQL_MULTI_TABLE or ACCESS_MULTI_TABLE by
''' checking whether the connection string starts with the Jet provider. Most routines report errors
''' through MSGERRO message boxes or swallow them instead of rethrowing.
''' </summary>
Module BBMASTER
#Region "DECLARAÇÕES E CONSTANTES"
    'TIPOS DE VARIÁVEIS GERAIS
    Friend Mode As String
    Friend oFileInfoCollection() As FileInfo
    Friend oFileInfo As FileInfo
    ''' <summary>
    ''' UsuarioSQL, SenhaSQL and BancoSQL are read by WGET_CRIARTABELA_SQL when Modo is "DIALOG".
    ''' IPSQL is also the data source for the WGET insert, update and delete helpers.
    ''' </summary>
    Friend UsuarioSQL As String
    Friend SenhaSQL As String
    Friend IPSQL As String
    Friend BancoSQL As String
    ''' <summary>
    ''' Connection text chosen by WGET_CRIARTABELA_SQL when Modo is "STRING".
    ''' </summary>
    Friend StringSQL As String
    Friend StringAccess As String
    ''' <summary>
    ''' Overwritten by CriarTabelaAccess and ACCESS_MULTI_TABLE with the database text each of them
    ''' connects to.
    ''' </summary>
    Friend BancoAccess As String

    ''' <summary>
    ''' Bitmap drawn by pd_PrintPage. PrintOBJETO assigns it before printing, so it must be set
    ''' before any PrintPage event fires.
    ''' </summary>
    Friend img As Bitmap
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on pd_PrintPage follows whatever PrintDocument is
    ''' assigned here. PrintOBJETO assigns a new one on every call and the handler stays attached.
    ''' </summary>
    Friend WithEvents Printout As Drawing.Printing.PrintDocument
    'LOGIN LORNEREX
    Friend BBusuarioLogado As String
    Friend BBSenhaLogada As String

    ''' <summary>
    ''' GDI pixel copy between device contexts, used by CaptureForm1 and SalvarImagem. dwRop
    ''' receives CopyPixelOperation.SourceCopy.
    ''' </summary>
    Friend Declare Unicode Function BitBlt Lib "gdi32.DLL" Alias "BitBlt" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean

    'CONEXÕES
    Friend ConnectionStringAccess As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & My.Application.Info.DirectoryPath & "\Base.accdb"

    ''' <summary>
    ''' Declared without a type, so it is late-bound. INSERTtoSQL runs its commands on it.
    ''' CriarTabelaAccess and ACCESS_MULTI_TABLE replace it with a new connection on each call, and
    ''' ACCESS_MULTI_TABLE also disposes it before returning.
    ''' </summary>
    Friend conexao = New OleDbConnection(ConnectionStringAccess)

    'Servidor SQL - Acesso as demais Tabelas
    Friend SERVIDOR As String = "Data Source=172.16.0.100;Persist Security Info=True;User ID=sa;PWD=<senha>;Initial Catalog=DBTELLETIADES"
    ''' <summary>
    ''' Built once from the initial SERVIDOR text. Later assignments to SERVIDOR do not change this
    ''' connection's string.
    ''' </summary>
    Friend ServidorSQL As New SqlConnection(SERVIDOR)

    Friend DirDiretorio As New DirectoryInfo(My.Application.Info.DirectoryPath)

    'STRING DE COMANDO
    'LEITOR DE COMANDOS(SEMPRE INICIA COMO "NADA")
    Friend SqlComm = New System.Data.SqlClient.SqlCommand("")

    Friend XMLBancoEmpresas As String = My.Application.Info.DirectoryPath & "\Empresas.xml"
    ''' <summary>
    ''' Compared against upper-cased extensions in fillImlWithFilesFromDir, so each entry must be
    ''' upper case with a leading dot.
    ''' </summary>
    Friend allowedExtensions() As String = {".PNG"}

    '------------------------------EXPORTAR DATAGRIDVIEW PARA EXCEL---------------------------
    Friend Enum xlsOption
        xlsSaveAs
        xlsOpen
    End Enum
#End Region

    ''' <summary>
    ''' Scans only the top level of dirPath, in GetFiles order, and adds each file whose extension
    ''' matches allowedExtensions to a new ImageList. A missing folder throws to the caller.
    ''' </summary>
    Friend Function fillImlWithFilesFromDir(ByRef dirPath As String) As ImageList
        Dim oImageList As New ImageList()
        Dim Filesindir() As String = IO.Directory.GetFiles(dirPath)
        For Each Arquivo As String In Filesindir
            For Each allowedExt As String In allowedExtensions
                ' The extension is upper-cased before comparing, so "foto.png" and "FOTO.PNG" both
                ' match ".PNG", while "foto.jpg" is skipped.
                If allowedExt = IO.Path.GetExtension(Arquivo).ToUpper Then oImageList.Images.Add(Image.FromFile(Arquivo))
            Next
        Next
        Return oImageList
    End Function

    'PEGAR IP INTERNO
    Friend Function GetIPLocal()
        Dim iphe As Net.IPHostEntry
        ' Resolves "LocalHost" to get the host name, then resolves that name to get the machine's
        ' address list.
        iphe = Net.Dns.GetHostEntry(Net.Dns.GetHostEntry("LocalHost").HostName)

        ' Formats the first four bytes of the first listed address as a dotted string, preceded by
        ' two carriage returns and followed by a line feed.
        Dim addr = iphe.AddressList(0).GetAddressBytes()
        Return vbCr & vbCr & addr(0) & "." & addr(1) & "." & addr(2) & "." & addr(3) & vbLf
    End Function

    ''' <summary>
    ''' Shows one message box per network interface whose status is Up, with its description and
    ''' physical address. The exception message is returned only when enumerating the interfaces
    ''' throws.
    ''' </summary>
    Friend Function GetMACADDRESS() As String
        Try
            For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus = OperationalStatus.Up Then
                    MessageBox.Show([String].Format("The MAC address of {0} is{1}{2}", ni.Description, Environment.NewLine, ni.GetPhysicalAddress()))
                End If
            Next
        Catch ex As Exception
            Dim err As String = ex.Message

            Return err
        End Try
    End Function
    'OPEN XML PRA UM DATAGRID VIEW##########################
    Private Sub CriarOUAbrirXML(ByVal Nome As String, ByVal CaminhoXML As String, ByVal Colunas() As ArrayList, ByVal DataGridViewObj As Object)
        Dim ds As New DataSet
        Dim dt As DataTable
        Try
            ds.ReadXml(CaminhoXML)
            dt = ds.Tables(Nome)
        Catch ex As System.IO.FileNotFoundException
            dt = New DataTable(Nome)
            For i = 0 To Colunas.Count - 1
                dt.Columns.Add(i)
            Next
            ds.Tables.Add(dt)
        End Try
        DataGridViewObj.DataSource = dt
    End Sub

    'GET ID PLACA MÂE
    Public Function GetPlacaMaeID() As String

        ' WMI query on Win32_BaseBoard. The loop keeps the SerialNumber of the last object
        ' returned, and with no objects the function returns Nothing.
        Dim mbs As New SelectQuery("Win32_BaseBoard")
        Dim mos As New ManagementObjectSearcher(mbs)
        Dim IDPlaca As String
        For Each mo As ManagementObject In mos.Get
            IDPlaca = mo("SerialNumber").ToString()
        Next

        Return IDPlaca
    End Function

    'enviar email
    Friend Function EnviarEmail(ByVal FromEmail As String, ByVal Password As String, ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, Optional ByVal Anexo As String = Nothing) As Boolean
        Try
            Dim e_mail As New MailMessage()
            e_mail.From = New MailAddress(FromEmail)
            e_mail.To.Add(ToEmail)
            e_mail.Subject = Subject
            e_mail.Body = Message

            Dim Smtp_Server As New SmtpClient("smtp.gmail.com")
            Smtp_Server.Port = 587
            Smtp_Server.Credentials = New Net.NetworkCredential(FromEmail, Password)
            Smtp_Server.EnableSsl = True

            ' Add the file attachment to this e-mail message.
            If Not String.IsNullOrEmpty(Anexo) Then
                Dim file As New System.Net.Mail.Attachment(Anexo, System.Net.Mime.MediaTypeNames.Application.Octet)
                e_mail.Attachments.Add(file)
            End If

            Smtp_Server.Send(e_mail)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    'PING PONG
    Friend Function PingPong(ByVal sender As Object)
        If sender.Visible = True Then
            sender.Visible = False
        Else
            sender.Visible = True
        End If

    End Function

    ''' <summary>
    ''' Handles Printout.PrintPage. It draws img once at the top-left of the page at its own size,
    ''' and HasMorePages = False ends the job after this single page.
    ''' </summary>
    Public Sub pd_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs) Handles Printout.PrintPage

        e.Graphics.DrawImage(img, 0, 0)

        e.HasMorePages = False
        e.PageSettings.Color = False
    End Sub

    'PING
    Friend Function PingarIP(ByVal InternetProtocol As String) As Integer

        Try

            Dim ping As New Ping

            Dim reply As PingReply = ping.Send(InternetProtocol)


            If reply.Status <> IPStatus.Success Then
                Return 0
            Else

                Return 1
            End If
        Catch ex As Exception
            Return 3
        End Try
    End Function

    'ABRIR INI/XML
    Friend Function INI_Ler(ByVal iniFile As String, ByVal section As String, ByVal searchKey As String, Optional ByVal nada As String = "") As String
        'abre um arquivo ini e retorna o valor "foundValue" da seção "section" com chave = "searchKey"
        Try
            ' Reads line by line. The section header and the key are matched case-insensitively,
            ' and the first matching key inside the section wins. A missing file, section or key
            ' returns "". Any exception is shown in a message box and also returns "".
            Dim iniSection As Boolean = False
            Dim lenSection As Integer = Len(section)
            Dim eqpos As Integer
            Dim foundvalue As String


            If Not File.Exists(iniFile) Then Return ""


            Using oStreamReader As StreamReader = New StreamReader(iniFile)
                While oStreamReader.Peek <> -1
                    Dim textline As String = oStreamReader.ReadLine
                    ' Compares the first Len(section)+2 characters with "[section]". Section
                    ' "Banco" matches "[banco] ;x" but not "[BancoX]", whose first seven
                    ' characters are "[BancoX".
                    If (Mid(LCase(textline), 1, lenSection + 2) = "[" & LCase(section) & "]") And iniSection = False Then
                        iniSection = True
                    ElseIf Mid(textline, 1, 1) = "[" And iniSection = True Then
                        Exit While
                    ElseIf (LCase(Trim(Split(textline, "=")(0))) = LCase(searchKey)) And iniSection = True Then
                        eqpos = InStr(textline, "=")
                        foundvalue = Mid(textline, eqpos + 1)

                        Return foundvalue
                    End If
                End While
                oStreamReader.Close()
            End Using
            Return ""
        Catch ee As Exception
            MsgBox(ee.Message)
            Return ""
        End Try
    End Function

    'ESCREVER INI/XML
    Friend Function INI_Escrever(ByVal iniFile As String, ByVal section As String, ByVal writeKey As String, ByVal writeValue As String, ByVal plocal As String)
        ' Rewrites iniFile from a copy of itself. It replaces the key's first line inside the
        ' section, or inserts the key before the next section header, or appends the section and
        ' key at the end. errNum records how far the work got (1 copy, 2 writer open, 3 rewrite).
        Dim errNum As Integer = 0
        Try
            'cria ou modifica um arquivo ini no formato:
            '------ini text------
            '[section]
            'writekey=writevalue
            '------ini text------
            'iniFile - caminho completo do arquivo ini que será criado ou modificado
            'section - seção que será criada ou modificada (sem [])
            'writekey - chave a ser inserida ou modificada
            'writevalue - valor para gravar com a writekey


            Const eoffile = "[eof]"
            ' Both names are appended directly to plocal, so plocal should be a folder path with
            ' no trailing separator. For example, "C:\App" gives
            ' "C:\App/tempsettingsorig_del.ini".
            Const tempfileappend = "/tempsettings_del.ini"
            Const origfileappend = "/tempsettingsorig_del.ini"

            Dim f As String 'usado
            Dim tempf As String 'arquivo ini temporário gerado separadamente
            Dim origf As String 'uma copia do arquivo ini original para leitura (para permitir Kill)

            Dim lenSection As Integer = Len(section)
            Dim eof As String = eoffile


            f = iniFile '(path & file)
            tempf = plocal & tempfileappend
            origf = plocal & origfileappend

            Dim fout As StreamWriter
            Dim newline As String
            Dim eqpos As Integer

            'verificar se existe o arquivo original ini temporário e apaga-lo
            If File.Exists(origf) = True Then File.Delete(origf)

            ' Any copy left over from an earlier call has already been deleted, so the existence
            ' check below reflects only whether iniFile itself existed.
            errNum = 1

            'cria uma copia do arquivo ini original para leitura
            If File.Exists(f) = True Then System.IO.File.Copy(f, origf, True)

            errNum = 2

            ' Opening with append False truncates iniFile at once. This is why the original
            ' content must be copied to origf first and read back from there. A missing iniFile is
            ' created empty.
            fout = New StreamWriter(f, False)  'cria o arquivo ini novo

            ' Written as "key = value" with spaces around "=", in the caller's casing for the key.
            newline = writeKey & " = " & writeValue

            ' secok becomes True once the key line has been written, inisection once the target
            ' header has been seen, and secdone once an "[eof]" marker line has been read.
            Dim secok As Boolean = False
            Dim inisection As Boolean = False
            Dim secdone As Boolean = False

            errNum = 3
            'se o arquivo ini original existir chama ele para leitura, se não grava uma copia
            If File.Exists(origf) = True Then
                Using oStreamReader As StreamReader = New StreamReader(origf)
                    While oStreamReader.Peek <> -1
                        'lê linha por linha do arquivo ini original e grava elas no arquivo novo
                        'quando acha a chave coloca no arquivo ini novo
                        Dim textline As String = oStreamReader.ReadLine

                        ' Exact, case-sensitive comparison of the first five characters with
                        ' "[eof]".
                        If Mid(textline, 1, 5) = eof Then secdone = True

                        ' Same prefix rule as in INI_Ler. The header line itself is copied
                        ' unchanged.
                        If (Mid(LCase(textline), 1, lenSection + 2) = "[" & LCase(section) & "]") And inisection = False Then
                            inisection = True
                            fout.WriteLine(textline)
                        ElseIf Mid(textline, 1, 1) = "[" And inisection = True And secok = False Then
                            'a seção acabou sem a chave: grava a chave antes da seção seguinte
                            fout.WriteLine(newline)
                            fout.WriteLine(textline)
                            secok = True
                        ElseIf (LCase(Trim(Split(textline, "=")(0))) = LCase(writeKey)) And inisection = True And secok = False Then
                            ' Replaces the matching key line. Because secok is then True, any
                            ' later duplicate of the key is copied as it stands. For example,
                            ' "user=a" in the section with writeKey "USER" becomes "USER = b".
                            fout.WriteLine(newline)
                            secok = True
                        Else
                            ' When "[eof]" arrives before the section has appeared, copying stops
                            ' there. The marker and every later line are dropped, and the section
                            ' with its key is appended by the block below.
                            If secdone = True And secok = False Then Exit While
                            fout.WriteLine(textline)
                        End If
                    End While
                    oStreamReader.Close()
                End Using
            End If

            'se não achou a chave no arquivo ini original
            'adiciona uma seção com chave no fim do arquivo inicial
            If secok = False Then
                ' If the section was found but was the last one and lacked the key, only the key
                ' line is appended, which puts it at the end of that section. Writing key y to
                ' "[A]" / "x = 1" gives "[A]" / "x = 1" / "y = v".
                If inisection = False Then
                    fout.WriteLine("[" & section & "]")
                End If
                fout.WriteLine(newline)
            End If

            ' Close flushes the buffered lines to iniFile.
            fout.Close()
            ' Every path returns "", so the result cannot tell callers whether the write
            ' succeeded.
            INI_Escrever = ""

        Catch ex As Exception
            INI_Escrever = ""
        End Try
    End Function

    'CAPTURAR IMAGEM DO OBJETO PARA IMPRESSÃO
    Public Function CaptureForm1(ByVal Obj As Object) As Bitmap
        ' Obj is late-bound and needs CreateGraphics and ClientRectangle. The bitmap takes the
        ' client area's size and is created compatible with the control's Graphics.
        Dim g1 As Graphics = Obj.CreateGraphics()
        Dim g2 As Graphics
        Dim MyImage As New Bitmap(Obj.ClientRectangle.Width, Obj.ClientRectangle.Height, g1)
        g2 = Graphics.FromImage(MyImage)
        ' Each GetHdc is paired with a ReleaseHdc before Dispose. While an HDC is held, that
        ' Graphics cannot be used for GDI+ drawing.
        Dim dc1 As IntPtr = g1.GetHdc()
        Dim dc2 As IntPtr = g2.GetHdc()
        ' Copies the control's client pixels, starting at its top-left, into the bitmap's device
        ' context unchanged.
        BitBlt(dc2, 0, 0, Obj.ClientRectangle.Width, Obj.ClientRectangle.Height, dc1, 0, 0, CopyPixelOperation.SourceCopy)
        g1.ReleaseHdc(dc1)
        g2.ReleaseHdc(dc2)
        g1.Dispose()
        g2.Dispose()
        ' Also writes the capture to PrintTemp.PNG in the application folder, overwriting any
        ' earlier capture.
        MyImage.Save(IO.Path.Combine(My.Application.Info.DirectoryPath, "PrintTemp.PNG"))
        Return MyImage
    End Function

    'SALVAR IMAGEM DO OBJETO
    Public Function SalvarImagem(ByVal Obj As Object, ByVal DiretorioEnomeArquivo As String) As Bitmap
        ' Same capture as CaptureForm1, but the bitmap is saved to the path the caller supplies
        ' instead of PrintTemp.PNG.
        Dim g1 As Graphics = Obj.CreateGraphics()
        Dim g2 As Graphics
        Dim MyImage As New Bitmap(Obj.ClientRectangle.Width, Obj.ClientRectangle.Height, g1)
        g2 = Graphics.FromImage(MyImage)
        Dim dc1 As IntPtr = g1.GetHdc()
        Dim dc2 As IntPtr = g2.GetHdc()
        BitBlt(dc2, 0, 0, Obj.ClientRectangle.Width, Obj.ClientRectangle.Height, dc1, 0, 0, CopyPixelOperation.SourceCopy)
        g1.ReleaseHdc(dc1)
        g2.ReleaseHdc(dc2)
        g1.Dispose()
        g2.Dispose()
        MyImage.Save(DiretorioEnomeArquivo)
        Return MyImage
    End Function

    'ALERT DE ERROS
    Friend Function MSGERRO(ByVal _Body As String, ByVal _VSERRO As Boolean)
        ' With _VSERRO True it shows Err.Description as a critical error and ignores _Body. Err is
        ' set when a Catch block is entered, so callers invoke this from inside their Catch.
        If _VSERRO = True Then
            MsgBox(Err.Description, MsgBoxStyle.Critical)
        Else
            MsgBox(_Body, MsgBoxStyle.Information)
        End If
    End Function

    'PROCURAR CONTROLE PELO NOME
    Friend Function FindControl(ByVal ControlName As String, ByVal CurrentControl As Control) As Control
        ' Depth-first search: each direct child's Name is checked before descending into it, and
        ' the first match is returned. For Form > Panel1 > txtNome, searching "txtNome" checks
        ' Panel1, then recurses into it and returns txtNome. Nothing is returned when no control
        ' matches.
        For Each ctr As Control In CurrentControl.Controls
            If ctr.Name = ControlName Then
                Return ctr
            End If
            ctr = FindControl(ControlName, ctr)
            If ctr IsNot Nothing Then
                Return ctr
            End If
        Next
        Return Nothing
    End Function

    'LEITORA DE LETRAS NA STRING -     'Fazer o mesmo processo 2x para criar delimitadores...
    Friend Function LeituraLETRAS(ByVal _ObjetText As String, ByVal _StringVerificar As String, ByRef _TextoSaida_AntesString As String, ByRef _TextoSaida_DepoisString As String)
        ' Splits text around a one-character delimiter. The text before its first occurrence goes
        ' to _TextoSaida_AntesString, and the text after its last occurrence goes to
        ' _TextoSaida_DepoisString. With "ab-cd-ef" and "-" the results are "ab" and "ef".
        Dim cont2 As String
        Dim antes As String
        Dim depois As String
        ' The loop runs to Length inclusive. The final index is past the end, and its
        ' IndexOutOfRangeException is swallowed by the inner Try.
        For t = 0 To _ObjetText.Length
            Try
                If _ObjetText(t) = _StringVerificar Then
                    Exit For
                Else
                    antes += _ObjetText(t)
                End If
            Catch ex As Exception
            End Try
        Next
        _TextoSaida_AntesString = antes

        ' Starting at Length, the first read throws and is swallowed, so the backward scan really
        ' begins at the last character. For "ab-cd-ef": index 8 fails, 7 gives "f", 6 gives "ef",
        ' and 5 hits "-" and stops.
        cont2 = _ObjetText.Length
        Do
            Try

                If _ObjetText(cont2) = _StringVerificar Then
                    Exit Do
                Else

                    depois = _ObjetText(cont2) & depois

                End If

            Catch ex As Exception

            End Try
            cont2 -= 1
            If cont2 < 1 Then Exit Do
        Loop
        _TextoSaida_DepoisString = depois

    End Function

    'Criar tabela
    Friend Function CriarTabelaDGV(ByVal _COMANDO As String, ByVal _DataGrid As Object, ByVal _Servidor As SqlClient.SqlConnection)
        ' Fills a DataTable from _COMANDO on the caller's connection, closes it, then binds the
        ' table to any late-bound object with a DataSource. The tabela1 check is always true, so
        ' binding happens whenever Fill and Close succeed. On error, MSGERRO shows
        ' Err.Description.
        Dim tabela As New DataTable()

        tabela.Clear()
        Dim tabela1 As New DataTable()
        Try
            ' An Open failure, such as the connection already being open, is ignored, and the fill
            ' proceeds on the connection as it is.
            _Servidor.Open()
        Catch ex As Exception

        End Try
        Try


            Dim sqlcomm As New SqlClient.SqlCommand(_COMANDO, _Servidor)

            Using sqlAdapter As New System.Data.SqlClient.SqlDataAdapter(sqlcomm)
                sqlAdapter.Fill(tabela)
            End Using

            _Servidor.Close()

            If tabela1 IsNot Nothing Then
                _DataGrid.DataSource = tabela
            End If


        Catch ex As Exception
            MSGERRO("", True)
        End Try
    End Function
    'EXPORTAR PARA EXCEL
    'export table to excel
    Friend Sub ExportToExcel(ByVal dgvName As DataGridView, ByVal [option] As xlsOption, Optional ByVal fileName As String = "")
        '---------------------------------------------------------
        ' Exports the info in a datagridview to a xls file which
        ' can be save in fileName or just oppened in Excel and
        ' lefted for the user, depends on the option parameter:
        '       xlsSaveAs: fileName must have a value.
        '       xlsOpen: fileName can be empty.
        '---------------------------------------------------------

        Dim xlsApp As New Excel.Application
        ' Drives Excel through COM interop. Headers go in row 1 in bold and grid rows start at row
        ' 2, one cell per grid cell. A 2-column, 3-row grid fills A1:B1 with headers and A2:B4
        ' with data. An editable grid's new-row placeholder is exported as a blank row.
        Dim xlsBook As Excel.Workbook
        Dim xlsSheet As Excel.Worksheet
        Dim xlsCol As Short
        Dim rowCount As Integer
        Dim cellCol As Integer

        Try
            'saves time if option is xlsSaveAs but no fileName is specified
            If [option] = xlsOption.xlsSaveAs And fileName = String.Empty Then Exit Sub

            'Save the current culture
            Dim ci As System.Globalization.CultureInfo
            ' en-US is set while cells are written so that numbers and dates are passed in a fixed
            ' format. The saved culture is put back afterwards.
            ci = System.Threading.Thread.CurrentThread.CurrentCulture
            'Set to invariant culture so decimals and dates have no problems
            System.Threading.Thread.CurrentThread.CurrentCulture =
                New System.Globalization.CultureInfo("en-US")

            'Add a book
            xlsBook = xlsApp.Workbooks.Add
            'Add a worksheet in the book
            xlsSheet = xlsBook.Worksheets(1)
            'Put the column titles in the worksheet
            xlsCol = 1
            For Each col As DataGridViewColumn In dgvName.Columns
                xlsSheet.Cells(1, xlsCol) = col.HeaderText
                xlsSheet.Cells(1, xlsCol).Font.Bold = True
                xlsCol += 1
            Next
            'LLENAR DGV
            rowCount = 2
            For Each row As DataGridViewRow In dgvName.Rows
                cellCol = 1

                'Put the info in the worksheet like the original DataGridView
                For Each cell As DataGridViewCell In row.Cells

                    ' Cell values are passed as they are, and Nothing values leave the Excel cell
                    ' empty.
                    xlsSheet.Cells(rowCount, cellCol) = cell.Value
                    cellCol += 1
                Next
                rowCount += 1
            Next

            'export and open the excel file
            Call xlsSheet.Columns.AutoFit()
            'depending on the option chosen
            If [option] = xlsOption.xlsSaveAs Then
                ' The save path closes the workbook and quits Excel. The open path leaves Excel
                ' running, visible and in the user's hands.
                xlsBook.SaveAs(fileName)
                xlsBook.Close()
                xlsApp.Quit()
                MSGERRO("Projeto Salvo com Sucesso!: " & fileName, False)
            Else
                xlsApp.Visible = True
            End If

            'set the current culture
            System.Threading.Thread.CurrentThread.CurrentCulture = ci
        Catch ex As Exception
            MSGERRO("Erro não identificado. Mensagem original:" & vbCrLf & ex.Message, False)
        Finally
            ' Dropping the COM references and collecting twice lets the runtime callable wrappers
            ' be finalized so the Excel process can exit. The first pass queues the finalizers and
            ' the second collects what they released.
            xlsSheet = Nothing
            xlsBook = Nothing
            xlsApp = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub

    'Importar planilha
    Friend Function ImportarExcel(ByVal arquivo As String, ByVal nomeAba As String) As DataSet
        ' Reads an .xls file through the Jet Excel 8.0 provider. nomeAba is used as the bracketed
        ' table name, so a whole worksheet is addressed with a trailing "$", as in "Plan1$". On
        ' failure the error is shown and an empty DataSet is returned.
        Dim DataSetAba As New DataSet 'Dataset que irá receber os dados da planilha

        'String de conexão com o arquivo do Excel
        Dim stringDaConexao As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & arquivo & ";Extended Properties=Excel 8.0;"

        Dim consulta As String = "select * from [" & nomeAba & "]" 'nomeAba: nome do "banco" no qual iremos retornar os dados

        Dim conectorOleDb As OleDb.OleDbConnection = Nothing 'Configurando o conector OLE DB
        Try
            conectorOleDb = New OleDb.OleDbConnection(stringDaConexao) 'Declaração do conector
            Dim objCmdSelect As New OleDb.OleDbCommand(consulta, conectorOleDb) 'Criação do comando Select (SQL)
            Dim objAdapter1 As New OleDb.OleDbDataAdapter(objCmdSelect) 'Criando um adaptador para o DataSet
            ' Fill opens and closes the connection itself. The result table inside the DataSet is
            ' named after nomeAba.
            objAdapter1.Fill(DataSetAba, nomeAba) 'O adaptador preenche o DataSet retornando os dados da aba "planilha1" (nomeAba)
        Catch ex As Exception
            'Caso algum erro ocorra, será capturado aqui!
            MSGERRO("", True)
        Finally
            'Isso acontece independente se algum erro acontecer ou não.
        End Try

        'Fechando o arquivo
        Try
            ' If the connection could not even be created, conectorOleDb is still Nothing. The
            ' resulting NullReferenceException is caught here.
            conectorOleDb.Close()
        Catch ex As Exception
            'algum erro será capturado aqui
        End Try
        Return DataSetAba 'Retornando o Dataset
    End Function

    ''' <summary>
    ''' Asks for a file name and then exports with xlsSaveAs. If the dialog is cancelled, FileName
    ''' is "", and ExportToExcel returns immediately without writing anything.
    ''' </summary>
    Friend Function ExportarEXCEL_novo(ByVal _DataGridView As DataGridView)
        ' Cria o objeto SaveFileDialog
        Dim salvar As New SaveFileDialog

        ' Define as propriedades do SaveFileDialog
        salvar.Title = "Exportando para Excel"
        salvar.DefaultExt = ".xls"
        salvar.AddExtension = True
        salvar.Filter = "Excel (*.xls)|*.xls|Todos Arquivos (*.*)|*.*"
        salvar.InitialDirectory = "Desktop"
        ' Abre o SaveFileDialog
        salvar.ShowDialog()
        ' Exibe o Excel
        Dim app As Object = CreateObject("Excel.Application", "")

        ExportToExcel(_DataGridView, xlsOption.xlsSaveAs, salvar.FileName)
    End Function

    ''' <summary>
    ''' Exports the grid with xlsOpen, which leaves the new workbook open and visible in Excel
    ''' without saving it.
    ''' </summary>
    Friend Function AbrirEXCEL(ByVal _DataGridView As DataGridView)
        ' Exibe o Excel
        Dim app As Object = CreateObject("Excel.Application", "")
        ExportToExcel(_DataGridView, xlsOption.xlsOpen)

    End Function

    ''' <summary>
    ''' Validates a Brazilian CNPJ by its two mod-11 check digits. It needs exactly 14 numeric
    ''' characters, so a masked "11.222.333/0001-81" fails the length test. For "11222333000181" the
    ''' first sum is 102, remainder 3, digit 8. The second sum is 120, remainder 10, digit 1. Both
    ''' match characters 13 and 14, so the function returns True.
    ''' </summary>
    Friend Function IsCNPJ(ByVal strCNPJ As String) As Boolean

        Dim iSoma As Double = 0
        Dim iDigito As Double = 0
        Dim iDigito2 As Double = 0
        Dim iValor As Double = 0
        Dim i As Integer

        'Inicia variável de função com Falso
        IsCNPJ = False
        'Checa o tamanho do CNPJ
        If Len(strCNPJ) <> 14 Then Exit Function
        'Checa se todos s caracteres do CGC são numérico
        If Not IsNumeric(strCNPJ) Then Exit Function

        iSoma = 0
        i = 0
        iValor = 5
        For i = 1 To 12
            iSoma = iSoma + Val(Mid(strCNPJ, i, 1)) * iValor
            ' Weights step down to 2 and then wrap to 9. The first digit uses
            ' 5,4,3,2,9,8,7,6,5,4,3,2, and the second uses the same sequence starting at 6 over 13
            ' characters.
            iValor = IIf(iValor > 2, iValor - 1, 9)
        Next i
        iSoma = iSoma Mod 11
        ' A remainder of 0 or 1 gives a check digit of 0. Any other remainder r gives 11 - r.
        iDigito = IIf(iSoma > 1, 11 - iSoma, 0)

        iSoma = 0
        i = 0
        iValor = 6
        For i = 1 To 13
            iSoma = iSoma + Val(Mid(strCNPJ, i, 1)) * iValor
            iValor = IIf(iValor > 2, iValor - 1, 9)
        Next i
        iSoma = iSoma Mod 11
        iDigito2 = IIf(iSoma > 1, 11 - iSoma, 0)

        If iDigito = Val(Mid(strCNPJ, 13, 1)) And iDigito2 = Val(Mid(strCNPJ, 14, 1)) Then
            IsCNPJ = True
        Else
            IsCNPJ = False
        End If

    End Function

    ''' <summary>
    ''' Captures the object into img, which also rewrites PrintTemp.PNG, then assigns a fresh
    ''' PrintDocument to the WithEvents field so pd_PrintPage handles it. The job prints to the
    ''' default printer, and print errors are swallowed.
    ''' </summary>
    Friend Function PrintOBJETO(ByVal _OBJ As Object)
        img = CaptureForm1(_OBJ)

        Printout = New Drawing.Printing.PrintDocument
        Try

            Printout.Print()
        Catch ex As Exception
        End Try
    End Function

    'Inserir Dados
    Friend Function INSERTtoSQL(ByVal _tabela As String, ByVal _colunas As String, ByVal _valores As String)

        Dim tabela As New DataTable

        ' Values arrive as one string separated by "','". "João','25" becomes two parameters,
        ' "João" and "25", both bound as strings. A Nothing _valores yields one empty parameter.
        ' The number of parts must match the number of names in _colunas.
        Dim partes() As String = If(_valores, "").Split(New String() {"','"}, StringSplitOptions.None)
        Dim marcadores(partes.Length - 1) As String
        For p As Integer = 0 To partes.Length - 1
            marcadores(p) = "?"
        Next
        ' The statement text has one "?" per part. OLE DB binds these positionally, so the
        ' parameter order below must follow the column order.
        Dim _List As String = "INSERT " & _tabela & " (" & _colunas & ") VALUES (" & String.Join(", ", marcadores) & ")"
        Dim oledbcomm As New OleDb.OleDbCommand(_List, conexao)
        For p As Integer = 0 To partes.Length - 1
            oledbcomm.Parameters.AddWithValue("?", partes(p))
        Next
        Try

            Dim sqlAdapter As New System.Data.OleDb.OleDbDataAdapter(oledbcomm)
            ' Runs the INSERT through DataAdapter.Fill on the shared conexao. Fill opens and
            ' closes the connection when it is found closed.
            sqlAdapter.Fill(tabela)

        Catch ex As Exception
            MSGERRO("Erro", True)
        End Try


    End Function
    'ATUALIZAR Dados
    Friend Function UPDATEtoSQL(ByVal _tabela As String, ByVal _valores As String, ByVal _WhereColuna1 As String, ByVal _WhereValor1 As String, ByVal _server As SqlClient.SqlConnection)
        Try
            ' _valores is placed verbatim as the SET clause. The filter uses LIKE with a bound
            ' value, so % and _ in _WhereValor1 act as wildcards, and a value without them matches
            ' under the column's collation.
            Dim _UPDATE As String = "UPDATE " & _tabela & " set " & _valores & " where " & _WhereColuna1 & " like @WhereValor1"

            Dim SqlComm = New SqlClient.SqlCommand(_UPDATE, _server)
            SqlComm.Parameters.AddWithValue("@WhereValor1", If(_WhereValor1, ""))
            _server.Open()
            SqlComm.ExecuteNonQuery()
        Catch ex As Exception
            ' Err.Number is passed as the body, but with the flag True, MSGERRO shows
            ' Err.Description instead. Close below runs on both the success and the failure path.
            MSGERRO(Err.Number, True)

        End Try
        _server.Close()
    End Function
    'DELETAR Dados
    Friend Function DELETEtoSQL(ByVal _tabela As String, ByVal _Wherecoluna As String, ByVal _WhereValor As String, ByVal _server As SqlClient.SqlConnection)

        ' Deletes every row whose column matches the LIKE pattern, so "%" matches all non-null
        ' values. Errors are swallowed without any message.
        Dim _List As String = "DELETE from " & _tabela & " where " & _Wherecoluna & " like @WhereValor"
        Dim SqlComm = New SqlClient.SqlCommand(_List, _server)
        SqlComm.Parameters.AddWithValue("@WhereValor", If(_WhereValor, ""))
        Dim tabela As New DataTable
        tabela.Clear()

        Try
            _server.Open()
            SqlComm.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        _server.Close()
    End Function

    'TODOS COMANDOS - EM SÍNTESE
    Friend Function CriarTabela(ByVal Comando As String, ByVal DGV As DataGridView, ByVal Tipo As String, ByVal Servidor As String)
        ' Servidor is a full connection string. The Tipo argument is overwritten: "ACCESS" when
        ' the text starts with the Jet provider (compared case-insensitively), otherwise "SQL".
        If InStr(Servidor, "Provider=Microsoft.Jet.OLEDB.4.0", CompareMethod.Text) = 1 Then
            Tipo = "ACCESS"
        Else
            Tipo = "SQL"
        End If

        Try
            ' SQL strings always go to SQL_MULTI_TABLE. On the Access side, a command starting
            ' with "I" runs without binding ("S"), and any other command runs and binds its rows
            ' ("N"). An empty command throws at Chars(0), which the surrounding Try swallows.
            If Tipo.Trim.Chars(0).ToString.ToUpper <> "A" Then
                If Comando.Chars(0).ToString.ToUpper = "I" Then
                    SQL_MULTI_TABLE(Comando, DGV, Servidor)
                Else
                    SQL_MULTI_TABLE(Comando, DGV, Servidor)
                End If
            Else
                'ACCESS
                If Comando.Chars(0).ToString.ToUpper = "I" Then
                    ' Strips the provider prefix to leave the file path, which ACCESS_MULTI_TABLE
                    ' adds back. "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\x.mdb" becomes
                    ' "C:\x.mdb".
                    ACCESS_MULTI_TABLE("S", Comando, DGV, Servidor.Replace("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=", ""))
                Else
                    ACCESS_MULTI_TABLE("N", Comando, DGV, Servidor.Replace("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=", ""))
                End If
            End If


        Catch ex As Exception

        End Try

        Try
        Catch ex As Exception

        End Try
    End Function
    'STRING DE CONEXÃO COM ACCESS
    'ACCESSCONEXÃO CORRETA COM VARIAÇÃO DE TABELAS
    Friend Function CriarTabelaAccess(ByVal _INSERT_S_OU_N As String, ByVal _Comando As String, ByVal _Datagrid As Object, ByVal Modo As String)
        'Comparação com 'DataAsset' e arquivo para comparação.

        Dim Comando As String

        'ACCESS
        Dim BancoAcessor As String = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath + "\DataAsset")
        ' Reads DataAsset from the application folder, and a missing file throws to the caller.
        ' The routine proceeds only when the text contains "Microsoft.Jet.OLEDB"
        ' (case-insensitive), since InStr returns 0, treated as False, when it is absent.
        Dim DataAsset As Integer = InStr(BancoAcessor, "Microsoft.Jet.OLEDB", CompareMethod.Text)
        If DataAsset Then
            BancoAccess = BancoAcessor
            Comando = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & BancoAccess
            conexao = New OleDbConnection(Comando)
            conexao.Open()
            If _INSERT_S_OU_N.ToUpper = "N" Then
                Dim tabela_geral As New DataTable
                Dim tabela As New DataTable
                Dim _Ainfo As OleDb.OleDbCommand = New OleDb.OleDbCommand(_Comando, conexao)
                Try
                    ' In "N" mode the command is first run with ExecuteNonQuery, whose failure is
                    ' shown titled "A1". Fill then runs the same command text to produce the rows
                    ' that are bound.
                    _Ainfo.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(Err.Description, MsgBoxStyle.Critical, "A1")
                End Try
                Try
                    Using sqlAdapter As New System.Data.OleDb.OleDbDataAdapter(_Ainfo)
                        sqlAdapter.Fill(tabela)
                    End Using
                Catch ex As Exception

                End Try

                ' tabela_geral is never Nothing, so the grid is always rebound, even to an empty
                ' table when Fill failed.
                If tabela_geral IsNot Nothing Then

                    _Datagrid.DataSource = tabela
                End If
            End If

            ' In "S" mode the command runs only through Fill. The rows are discarded, the grid is
            ' left untouched, and failures are shown titled "A2".
            If _INSERT_S_OU_N.ToUpper = "S" Then
                Dim tabela2 As DataTable
                Dim _Ainfo2 As OleDb.OleDbCommand
                Dim sqlAdapter2 As OleDb.OleDbDataAdapter
                Try
                    tabela2 = New DataTable
                    _Ainfo2 = New OleDb.OleDbCommand(_Comando, conexao)
                    sqlAdapter2 = New System.Data.OleDb.OleDbDataAdapter(_Ainfo2)
                    sqlAdapter2.Fill(tabela2)
                Catch ex As Exception
                    MsgBox(Err.Description, MsgBoxStyle.Critical, "A2")
                End Try

            End If
            Try
                conexao.Close()

            Catch ex As Exception

            End Try

        End If
    End Function
    '------------------------------------------------------------------------------
    'CRIAR TABELA
    Friend Function ACCESS_MULTI_TABLE(ByVal _INSERT_S_OU_N As String, ByVal _Comando As String, ByVal _Datagrid As Object, ByVal URLBanco As String)
        'Comparação com 'DataAsset' e arquivo para comparação.
        BancoAccess = URLBanco
        ' Replaces the shared conexao with a new Jet connection to URLBanco. An Open failure is
        ' not caught here and propagates to the caller, which CriarTabela swallows.
        Dim Comando As String
        Comando = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & BancoAccess
        conexao = New OleDbConnection(Comando)
        conexao.Open()

        If _INSERT_S_OU_N.ToUpper = "N" Then
            Dim tabela_geral As New DataTable
            Dim tabela As New DataTable
            Dim _Ainfo As OleDb.OleDbCommand = New OleDb.OleDbCommand(_Comando, conexao)
            Try
                _Ainfo.ExecuteNonQuery()
            Catch ex As Exception

            End Try
            Try
                Using sqlAdapter = New OleDb.OleDbDataAdapter(_Ainfo)
                    sqlAdapter.Fill(tabela)

                End Using
            Catch ex As Exception

            End Try

            If tabela_geral IsNot Nothing Then

                _Datagrid.DataSource = tabela
            End If
        End If

        ' Runs the command through Fill without touching the grid, and shows ex.Message if it
        ' fails.
        If _INSERT_S_OU_N.ToUpper = "S" Then
            Dim tabela2 As DataTable
            Dim _Ainfo2 As OleDb.OleDbCommand
            Dim sqlAdapter2 As OleDb.OleDbDataAdapter
            Try
                tabela2 = New DataTable
                _Ainfo2 = New OleDb.OleDbCommand(_Comando, conexao)
                sqlAdapter2 = New OleDb.OleDbDataAdapter(_Ainfo2)
                sqlAdapter2.Fill(tabela2)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try

        End If

        Try
            conexao.Close()

        Catch ex As Exception

        End Try

        ' The shared connection is disposed on exit, so later users of conexao rely on it being
        ' assigned again first.
        conexao.Dispose()

    End Function
    'Outros comandos
    '------------------------------------------------------------------------------
    'CRIAR TABELA

    'Criando TABELA EM SQL WINDOWS/NÃO ESQUECER DE FEHCAR
    Friend Function WGET_CRIARTABELA_SQL(ByVal _COMANDO As String, ByVal _DataGrid As Object, ByVal Usuario As String, ByVal Senha As String, ByVal Modo As String)
        'AQUI, E NECESSARIO O RETORNO DE TABELA PELO COMANDO, PARA QUE POSSA POPULAR O DATAGRID PASSADO

        Dim Comando As String

        ' Modo selects the text stored in Comando: "DIALOG" uses the module credentials, "PARAM"
        ' uses the arguments, and "STRING" uses StringSQL.
        If Modo = "DIALOG" Then
            Comando = "Data Source=" & IPSQL & ";Persist Security Info=True;User ID=" & UsuarioSQL & ";PWD=" & SenhaSQL & ";Initial Catalog=" & BancoSQL
        End If
        If Modo = "PARAM" Then
            Comando = "Data Source=" & IPSQL & ";Persist Security Info=True;User ID=" & Usuario & ";PWD=" & Senha & ";Initial Catalog=" & BancoSQL
        End If
        If Modo = "STRING" Then
            Comando = StringSQL

        End If

        ' The connection actually opened is built from the DataAsset file, read by relative path
        ' from the process's current directory. TrimEnd removes trailing whitespace such as a
        ' final newline, and the text also overwrites SERVIDOR.
        Dim VerDataDB As String = My.Computer.FileSystem.ReadAllText("DataAsset")
        SERVIDOR = VerDataDB.TrimEnd 'Necessário com txt do , Switchar Windos local x Produção
        Dim ServerSQLCONN As New SqlClient.SqlConnection(SERVIDOR)
        Dim tabela As New DataTable
        tabela.Clear()
        Dim tabela1 As New DataTable
        Try
            ServerSQLCONN.Open()
        Catch ex As Exception
        End Try
        Try
            Try
                Dim sqlcomm As New SqlClient.SqlCommand(_COMANDO, ServerSQLCONN)
                Try
                    ' Overwrites a log file on the C: drive with the command text before running
                    ' it. Failures to write the log are ignored.
                    My.Computer.FileSystem.WriteAllText("C:\'Log.log", sqlcomm.CommandText, False)
                Catch ex As Exception
                End Try
                Using sqlAdapter As New SqlClient.SqlDataAdapter(sqlcomm)
                    ' Fill errors are swallowed, so the grid is then bound to an empty table with
                    ' no columns.
                    sqlAdapter.Fill(tabela)
                End Using
            Catch ex As Exception
                Try

                Catch ex2 As Exception

                End Try

            End Try
            Try
                ServerSQLCONN.Close()
            Catch ex As Exception
            End Try


            If tabela1 IsNot Nothing Then
                _DataGrid.DataSource = tabela
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Exclamation, "WGT")
        End Try


    End Function
    Friend Function SQL_MULTI_TABLE(ByVal _COMANDO As String, ByVal _DataGrid As Object, ByVal Server As String)
        ' Server is a full connection string and is stored in SERVIDOR, so later readers of
        ' SERVIDOR see the last one used. Every error is swallowed. On failure the grid is bound
        ' to an empty table, which clears what it showed before.
        SERVIDOR = Server
        'DataBase SQl
        Dim ServerSQLCONN As New SqlClient.SqlConnection(SERVIDOR)
        Dim tabela As New DataTable
        tabela.Clear()
        Dim tabela1 As New DataTable
        Try
            ServerSQLCONN.Open()
        Catch ex As Exception
        End Try
        Try
            Try
                Dim sqlcomm As New SqlClient.SqlCommand(_COMANDO, ServerSQLCONN)
                Using sqlAdapter As New SqlClient.SqlDataAdapter(sqlcomm)
                    sqlAdapter.Fill(tabela)
                End Using
            Catch ex As Exception

            End Try
            Try
                ServerSQLCONN.Close()
            Catch ex As Exception
            End Try


            If tabela1 IsNot Nothing Then
                _DataGrid.DataSource = tabela
            End If
        Catch ex As Exception

        End Try
        ServerSQLCONN.Dispose()
    End Function

    'Inserir Dados
    Friend Function WGET_INSERT_SQL(ByVal _tabela As String, ByVal _colunas As String, ByVal _valores As String, ByVal Usuario As String, ByVal Senha As String)
        'MotorSQL

        Dim Comando As String = "Data Source=" & IPSQL & ";Persist Security Info=True;User ID=" & Usuario & ";PWD=" & Senha & ";Initial Catalog=DBTELLETIA"
        Dim conexao_sql = New System.Data.SqlClient.SqlConnection(Comando)
        Dim tabela As New DataTable
        Dim partes() As String = If(_valores, "").Split(New String() {"','"}, StringSplitOptions.None)
        Dim marcadores(partes.Length - 1) As String
        For p As Integer = 0 To partes.Length - 1
            ' Named parameters follow part order. "a','b" gives "INSERT T (c1, c2) VALUES
            ' (@Valor0, @Valor1)".
            marcadores(p) = "@Valor" & p
        Next
        Dim _List As String = "INSERT " & _tabela & " (" & _colunas & ") VALUES (" & String.Join(", ", marcadores) & ")"
        Dim sqlcomm As New SqlClient.SqlCommand(_List, conexao_sql)
        For p As Integer = 0 To partes.Length - 1
            sqlcomm.Parameters.AddWithValue(marcadores(p), partes(p))
        Next
        Try

            Dim sqlAdapter As New System.Data.SqlClient.SqlDataAdapter(sqlcomm)
            sqlAdapter.Fill(tabela)

        Catch ex As Exception
            MSGERRO(Err.Description, True)
        End Try


    End Function
    'ATUALIZAR Dados
    Friend Function WGET_UPDATE_SQL(ByVal _tabela As String, ByVal _valores As String, ByVal _WhereColuna1 As String, ByVal _WhereValor1 As String, ByVal Usuario As String, ByVal Senha As String)
        ' Same statement shape as UPDATEtoSQL, but on its own connection built from IPSQL and the
        ' supplied credentials.
        Dim Comando As String = "Data Source=" & IPSQL & ";Persist Security Info=True;User ID=" & Usuario & ";PWD=" & Senha & ";Initial Catalog=DBTELLETIA"
        Dim conexao_sql = New System.Data.SqlClient.SqlConnection(Comando)
        Try
            Dim _UPDATE As String = "UPDATE " & _tabela & " set " & _valores & " where " & _WhereColuna1 & " like @WhereValor1"
            Dim SqlComm = New SqlClient.SqlCommand(_UPDATE, conexao_sql)
            SqlComm.Parameters.AddWithValue("@WhereValor1", If(_WhereValor1, ""))
            Try
                ' Overwrites a text file on C: with the statement. The text contains the
                ' @WhereValor1 placeholder, not the bound value, and write failures are ignored.
                My.Computer.FileSystem.WriteAllText("C:\SQL.txt", SqlComm.CommandText, False)
            Catch ex As Exception
            End Try
            conexao_sql.Open()
            SqlComm.ExecuteNonQuery()
        Catch ex As Exception
            MSGERRO(Err.Number, True)

        End Try
        ' SqlConnection.Close is a no-op on a connection that never opened, so this line is
        ' reached after either outcome without throwing.
        conexao_sql.Close()
    End Function
    'DELETAR Dados
    Friend Function WGET_DELETE_SQL(ByVal _tabela As String, ByVal _Wherecoluna As String, ByVal _WhereValor As String, ByVal Usuario As String, ByVal Senha As String)

        Dim Comando As String = "Data Source=" & IPSQL & ";Persist Security Info=True;User ID=" & Usuario & ";PWD=" & Senha & ";Initial Catalog=DBTELLETIA"
        Dim conexao_sql = New System.Data.SqlClient.SqlConnection(Comando)
        Dim tabela As New DataTable
        tabela.Clear()
        ' Same LIKE rule as DELETEtoSQL, with "%" matching every non-null value. Unlike that
        ' routine, failures here are shown through MSGERRO.
        Dim _List As String = "DELETE from " & _tabela & " where " & _Wherecoluna & " like @WhereValor"
        Dim SqlComm = New SqlClient.SqlCommand(_List, conexao_sql)
        SqlComm.Parameters.AddWithValue("@WhereValor", If(_WhereValor, ""))


        Try
            conexao_sql.Open()
            SqlComm.ExecuteNonQuery()
        Catch ex As Exception
            MSGERRO(Err.Description, True)
        End Try


        conexao_sql.Close()
    End Function

    'Receita
    Friend Function PesquisarCNPJ_naRECEITA()

    End Function

End Module
