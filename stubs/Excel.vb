' Stand-in for Microsoft Excel (COM server, ProgId Excel.Application), which can't be had here.
' Only the members that BBMASTER calls. A workbook keeps its cells in memory; SaveAs writes the sheet
' as tab-separated text, which Excel opens. Made visible, it writes each open workbook to a file in
' the temp folder, where a user can open it.
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Workbooks As New Workbooks
        Private _Visible As Boolean

        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal value As Boolean)
                _Visible = value
                If value Then
                    For Each Pasta As Workbook In Workbooks.Abertas
                        Pasta.SaveAs(IO.Path.Combine(IO.Path.GetTempPath(), "Pasta" & Guid.NewGuid.ToString("N") & ".xls"))
                    Next
                End If
            End Set
        End Property

        Public Sub Quit()
            Workbooks.Abertas.Clear()
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly Abertas As New List(Of Workbook)

        Public Function Add() As Workbook
            Dim Pasta As New Workbook
            Abertas.Add(Pasta)
            Return Pasta
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly Planilhas As New List(Of Worksheet) From {New Worksheet}

        Public Function Worksheets(ByVal Indice As Integer) As Worksheet
            Return Planilhas(Indice - 1)
        End Function

        Public Sub SaveAs(ByVal Filename As String)
            Dim Celulas = Planilhas(0).Cells.Celulas
            Dim Texto As New Text.StringBuilder
            Dim Colunas As Integer = If(Celulas.Count = 0, 0, Celulas.Keys.Max(Function(k) k.Item2))
            For Linha As Integer = 1 To If(Celulas.Count = 0, 0, Celulas.Keys.Max(Function(k) k.Item1))
                Dim Valores As New List(Of String)
                For Coluna As Integer = 1 To Colunas
                    Valores.Add(If(Celulas.ContainsKey((Linha, Coluna)), Convert.ToString(Celulas((Linha, Coluna)).Value), ""))
                Next
                Texto.AppendLine(String.Join(vbTab, Valores))
            Next
            IO.File.WriteAllText(Filename, Texto.ToString)
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Worksheet
        Public ReadOnly Cells As New Range
        Public ReadOnly Property Columns As Range
            Get
                Return Cells
            End Get
        End Property
    End Class

    Public Class Range
        Friend ReadOnly Celulas As New Dictionary(Of (Integer, Integer), Range)
        Public Value As Object
        Public ReadOnly Font As New Font

        Default Public Property Item(ByVal Linha As Integer, ByVal Coluna As Integer) As Object
            Get
                If Not Celulas.ContainsKey((Linha, Coluna)) Then Celulas((Linha, Coluna)) = New Range
                Return Celulas((Linha, Coluna))
            End Get
            Set(ByVal value As Object)
                Item(Linha, Coluna).Value = value
            End Set
        End Property

        ' Text columns have no width to fit.
        Public Sub AutoFit()
        End Sub
    End Class

    Public Class Font
        Public Bold As Boolean
    End Class
End Namespace
