' Stand-in for DevExpress (namespace DevExpress.XtraSpreadsheet), written from EvraVik's call sites, not from DevExpress's code.
' A read-only DataGridView: LoadDocument shows .csv files (comma or semicolon separated, quoted fields);
' other workbook formats cannot be read here and load as False.
Imports System.IO

Namespace DevExpress.XtraSpreadsheet

    Public Class SpreadsheetControl
        Inherits DataGridView

        Public Sub New()
            [ReadOnly] = True
            AllowUserToAddRows = False
            RowHeadersVisible = False
            ColumnHeadersVisible = False
            BackgroundColor = Color.White
        End Sub

        Public Function LoadDocument(fileName As String) As Boolean
            Rows.Clear()
            Columns.Clear()
            ' Unlike the DevExpress SpreadsheetControl, which also opens workbook formats such as
            ' .xlsx and .xls, this stub reads only .csv, and it empties the grid before that
            ' check.
            If Not Path.GetExtension(fileName).Equals(".csv", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim lines = File.ReadAllLines(fileName)
            Dim separator = If(lines.Length > 0 AndAlso lines(0).Count(Function(c) c = ";"c) > lines(0).Count(Function(c) c = ","c), ";"c, ","c)
            For Each line In lines
                Dim cells = SplitCsv(line, separator)
                While Columns.Count < cells.Count
                    Columns.Add("C" & Columns.Count, ChrW(AscW("A"c) + Columns.Count Mod 26))
                End While
                Rows.Add(cells.ToArray())
            Next
            Return True
        End Function

        Private Shared Function SplitCsv(line As String, separator As Char) As List(Of String)
            Dim cells As New List(Of String)
            Dim cell As New Text.StringBuilder()
            Dim quoted = False
            For i = 0 To line.Length - 1
                Dim c = line(i)
                If c = """"c Then
                    If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        cell.Append(c) : i += 1
                    Else
                        quoted = Not quoted
                    End If
                ElseIf c = separator AndAlso Not quoted Then
                    cells.Add(cell.ToString()) : cell.Clear()
                Else
                    cell.Append(c)
                End If
            Next
            cells.Add(cell.ToString())
            Return cells
        End Function
    End Class

End Namespace
