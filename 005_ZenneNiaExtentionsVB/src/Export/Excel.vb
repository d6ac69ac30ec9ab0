Imports System.IO
Imports ClosedXML.Excel

Namespace Global.ZenneNia.Extentions.Export
    ''' <summary>
    ''' Writes the visible columns of a grid, with their header texts and the cells as shown, to an
    ''' Excel workbook the user names.
    ''' </summary>
    Public NotInheritable Class Excel
        ''' <summary>
        ''' Shows a save dialog and returns without writing if the user cancels; otherwise it passes
        ''' the chosen path to the overload below.
        ''' </summary>
        Public Shared Sub ExportToExcel(ByVal grid As DataGridView)
            Using dialog As New SaveFileDialog With {.Filter = "Excel|*.xlsx", .DefaultExt = "xlsx", .AddExtension = True}
                If dialog.ShowDialog() <> DialogResult.OK Then Return
                ExportToExcel(grid, dialog.FileName)
            End Using
        End Sub

        ''' <summary>Numbers stay numbers; every other value is written as its shown text.</summary>
        Public Shared Sub ExportToExcel(ByVal grid As DataGridView, ByVal fileName As String)
            ' Visible columns in on-screen order (DisplayIndex); list position c maps to sheet
            ' column c + 1, since worksheet cells are 1-based.
            Dim columns = grid.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
            Using workbook As New XLWorkbook()
                Dim sheet = workbook.Worksheets.Add("Data")
                For c As Integer = 0 To columns.Count - 1
                    sheet.Cell(1, c + 1).Value = columns(c).HeaderText
                    sheet.Cell(1, c + 1).Style.Font.Bold = True
                Next
                ' Data starts under the header row; r advances only for written rows, so skipped
                ' rows leave no gaps.
                Dim r As Integer = 2
                For Each row As DataGridViewRow In grid.Rows
                    ' Skips the grid's blank new-row placeholder and hidden rows.
                    If row.IsNewRow OrElse Not row.Visible Then Continue For
                    For c As Integer = 0 To columns.Count - 1
                        ' Index is the column's position in grid.Columns, so cells are read
                        ' correctly even when display order differs.
                        Dim value = row.Cells(columns(c).Index).Value
                        ' Decimal 12.5 is written as numeric 12.5, while a Date or Single falls
                        ' through to its formatted text.
                        If TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Decimal Then
                            sheet.Cell(r, c + 1).Value = Convert.ToDouble(value)
                        Else
                            sheet.Cell(r, c + 1).Value = Convert.ToString(row.Cells(columns(c).Index).FormattedValue)
                        End If
                    Next
                    r += 1
                Next
                workbook.SaveAs(fileName)
            End Using
        End Sub
    End Class
End Namespace
