' Stand-in for the Jet engine behind System.Data.OleDb, which Mono does not implement. Only the
' members that BBMASTER calls. An Access base (the connection string's Data Source) is a SQLite file
' run through Mono.Data.Sqlite; a source with "Extended Properties=Excel 8.0" is a workbook (.xls,
' .xlsx, or the Excel stand-in's text file) read with ExcelDataReader, where "select * from [Aba]"
' gives that sheet's rows under its first row's names. Statements run as given.
Imports Mono.Data.Sqlite
Imports ExcelDataReader

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Fonte As String
        Friend ReadOnly Planilha As Boolean
        Friend ReadOnly Base As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim Partes As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Fonte = CStr(Partes("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
            Planilha = Partes.ContainsKey("Extended Properties") AndAlso CStr(Partes("Extended Properties")).StartsWith("Excel")
            If Not Planilha Then Base = New SqliteConnection("Data Source=" & Fonte)
        End Sub

        Public Sub Open()
            Base?.Open()
        End Sub

        Public Sub Close()
            Base?.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Base?.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Valores As New List(Of Object)

        ' Jet binds its "?" markers by position, so the name is not kept.
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Valores.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Texto As String
        Friend ReadOnly Conexao As OleDbConnection
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Texto = cmdText
            Conexao = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using Comando = Preparar()
                Return Comando.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Preparar() As SqliteCommand
            Dim Comando As New SqliteCommand(Texto, Conexao.Base)
            For Each Valor As Object In Parameters.Valores
                Comando.Parameters.Add(New SqliteParameter With {.Value = Valor})
            Next
            Return Comando
        End Function
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly Comando As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Comando = selectCommand
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using Adaptador As New SqliteDataAdapter(Comando.Preparar())
                Return Adaptador.Fill(dataTable)
            End Using
        End Function

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            If Not Comando.Conexao.Planilha Then
                Using Adaptador As New SqliteDataAdapter(Comando.Preparar())
                    Return Adaptador.Fill(dataSet, srcTable)
                End Using
            End If
            Dim Aba As String = Comando.Texto.Split("["c, "]"c)(1).TrimEnd("$"c)
            Using Arquivo = IO.File.OpenRead(Comando.Conexao.Fonte)
                Dim Leitor As IExcelDataReader
                Dim Texto As Boolean = False
                Try
                    Leitor = ExcelReaderFactory.CreateReader(Arquivo)
                Catch ex As Exceptions.HeaderException
                    ' Not a binary or open XML workbook: a text sheet, which has one sheet and no sheet name.
                    Arquivo.Position = 0
                    Texto = True
                    Leitor = ExcelReaderFactory.CreateCsvReader(Arquivo)
                End Try
                Using Leitor
                    Do
                        If Texto OrElse String.Equals(Leitor.Name, Aba, StringComparison.OrdinalIgnoreCase) Then
                            Dim Tabela As DataTable = dataSet.Tables.Add(srcTable)
                            While Leitor.Read()
                                Dim Valores(Leitor.FieldCount - 1) As Object
                                Leitor.GetValues(Valores)
                                If Tabela.Columns.Count = 0 Then
                                    For Each Nome As Object In Valores
                                        Tabela.Columns.Add(Convert.ToString(Nome))
                                    Next
                                Else
                                    Tabela.Rows.Add(Valores)
                                End If
                            End While
                            Return Tabela.Rows.Count
                        End If
                    Loop While Leitor.NextResult()
                End Using
            End Using
            Throw New ArgumentException("'" & Aba & "' is not a valid name.")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
