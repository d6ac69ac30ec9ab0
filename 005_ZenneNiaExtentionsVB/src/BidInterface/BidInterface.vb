Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Global.ZenneNia.Extentions.BidInterface
    ''' <summary>
    ''' Draws a grid into the active view as a table: a text note per header and shown cell, and
    ''' detail lines around the rows and columns, from the view origin down and to the right.
    ''' </summary>
    Public NotInheritable Class BidInterface
        ''' <summary>
        ''' Revit lengths are in feet, so millimetres are divided by 304.8.
        ''' </summary>
        Private Const MillimetresPerFoot As Double = 304.8

        ''' <summary>Draws with the default format.</summary>
        Public Shared Sub DrawTable(ByVal grid As DataGridView, ByVal uiApp As UIApplication, ByVal caption As String)
            ' The form is never shown here, so its default row height and column width are used.
            Using format As New VB.DrawDataTable.TableDataFormatForm(grid, uiApp, caption)
                Draw(grid, uiApp, caption, format.RowHeight, format.ColumnWidth)
            End Using
        End Sub

        ''' <summary>Asks for the format first; nothing is drawn when the dialog is cancelled.</summary>
        Public Shared Sub DrawTableModal(ByVal grid As DataGridView, ByVal uiApp As UIApplication, ByVal caption As String)
            Using format As New VB.DrawDataTable.TableDataFormatForm(grid, uiApp, caption)
                If format.ShowDialog() <> DialogResult.OK Then Return
                Draw(grid, uiApp, caption, format.RowHeight, format.ColumnWidth)
            End Using
        End Sub

        ''' <summary>
        ''' Heights and widths arrive as paper millimetres and are scaled to model feet below.
        ''' </summary>
        Private Shared Sub Draw(ByVal grid As DataGridView, ByVal uiApp As UIApplication, ByVal caption As String, ByVal rowHeightMm As Double, ByVal columnWidthMm As Double)
            Dim document = uiApp.ActiveUIDocument.Document
            Dim view = document.ActiveView
            ' Only visible columns are drawn, in their on-screen display order, not their index
            ' order.
            Dim columns = grid.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
            ' Without an active view or a visible column nothing is drawn and no transaction is
            ' started.
            If view Is Nothing OrElse columns.Count = 0 Then Return
            Dim rows As New List(Of String())
            rows.Add(columns.Select(Function(c) c.HeaderText).ToArray())
            For Each row As DataGridViewRow In grid.Rows
                ' The grid's blank new-entry row and hidden rows are left out.
                If row.IsNewRow OrElse Not row.Visible Then Continue For
                ' Cells give their formatted display text, and Convert.ToString turns Nothing into
                ' an empty string.
                rows.Add(columns.Select(Function(c) Convert.ToString(row.Cells(c.Index).FormattedValue)).ToArray())
            Next
            ' For example, 6 mm at a view scale of 100 gives 6 * 100 / 304.8 ≈ 1.969 ft.
            Dim rowHeight = rowHeightMm * view.Scale / MillimetresPerFoot
            Dim columnWidth = columnWidthMm * view.Scale / MillimetresPerFoot
            Dim width = columnWidth * columns.Count
            Dim height = rowHeight * rows.Count
            ' Inside a command's open transaction the drawing is one sub-transaction of it.
            Dim transaction As Transaction = Nothing
            Dim subTransaction As SubTransaction = Nothing
            If document.IsModifiable Then
                subTransaction = New SubTransaction(document)
                subTransaction.Start()
            Else
                ' The caption names the transaction, with "Draw Table" used when it is empty.
                transaction = New Transaction(document, If(String.IsNullOrEmpty(caption), "Draw Table", caption))
                transaction.Start()
            End If
            For r As Integer = 0 To rows.Count - 1
                For c As Integer = 0 To columns.Count - 1
                    ' Text is inset from the cell's top-left corner by a fifth of the row height,
                    ' and rows go down in negative Y; for example, row 1 with 1.969 ft rows starts
                    ' at y ≈ -1.969 - 0.394 = -2.362.
                    Dim origin As New XYZ(c * columnWidth + rowHeight * 0.2, -r * rowHeight - rowHeight * 0.2, 0)
                    ' Text wraps at 90% of the column width, anchored at its top left.
                    document.Create.NewTextNote(view, origin, XYZ.BasisX, XYZ.BasisY, columnWidth * 0.9, TextAlignFlags.TEF_ALIGN_LEFT Or TextAlignFlags.TEF_ALIGN_TOP, rows(r)(c))
                Next
            Next
            ' The inclusive bound draws rows.Count + 1 lines, so the top and bottom borders are
            ' included.
            For r As Integer = 0 To rows.Count
                document.Create.NewDetailCurve(view, Line.CreateBound(New XYZ(0, -r * rowHeight, 0), New XYZ(width, -r * rowHeight, 0)))
            Next
            ' Likewise columns.Count + 1 vertical lines, both side borders included.
            For c As Integer = 0 To columns.Count
                document.Create.NewDetailCurve(view, Line.CreateBound(New XYZ(c * columnWidth, 0, 0), New XYZ(c * columnWidth, -height, 0)))
            Next
            ' Whichever of the two was started is committed.
            If subTransaction IsNot Nothing Then subTransaction.Commit() Else transaction.Commit()
        End Sub
    End Class
End Namespace
