Imports Autodesk.Revit.UI

Namespace DrawDataTable
    ''' <summary>
    ''' The format a grid is drawn in as a table: row height and column width on paper, in
    ''' millimetres, taken to the view's scale when drawn.
    ''' </summary>
    Public Class TableDataFormatForm
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Row height is 1 to 100 mm with one decimal and defaults to 6.
        ''' </summary>
        Private ReadOnly _rowHeight As New NumericUpDown With {.Name = "numericRowHeight", .Minimum = 1, .Maximum = 100, .DecimalPlaces = 1, .Value = 6}
        ''' <summary>
        ''' Column width is 5 to 500 mm and defaults to 30.
        ''' </summary>
        Private ReadOnly _columnWidth As New NumericUpDown With {.Name = "numericColumnWidth", .Minimum = 5, .Maximum = 500, .DecimalPlaces = 1, .Value = 30}

        Public Sub New(ByVal grid As DataGridView, ByVal uiApp As UIApplication, ByVal caption As String)
            ' Only a Nothing caption becomes "Table"; an empty caption gives an empty title.
            Text = If(caption, "Table")
            Size = New System.Drawing.Size(300, 160)
            StartPosition = FormStartPosition.CenterScreen
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            ' Labels go in column 0 and inputs in column 1.
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3}
            layout.Controls.Add(New Label With {.Text = "Row height (mm)", .AutoSize = True}, 0, 0)
            layout.Controls.Add(_rowHeight, 1, 0)
            layout.Controls.Add(New Label With {.Text = "Column width (mm)", .AutoSize = True}, 0, 1)
            layout.Controls.Add(_columnWidth, 1, 1)
            Dim ok As New Button With {.Name = "buttonOK", .Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancel As New Button With {.Name = "buttonCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            ' Right-to-left flow puts Cancel at the far right.
            buttons.Controls.AddRange(New Control() {cancel, ok})
            Controls.Add(layout)
            Controls.Add(buttons)
            ' Enter confirms and Esc cancels through these buttons.
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        Public ReadOnly Property RowHeight As Double
            Get
                ' The decimal value is turned into Double for the drawing arithmetic, and it reads
                ' the default even when the dialog was never shown, as DrawTable relies on.
                Return CDbl(_rowHeight.Value)
            End Get
        End Property

        Public ReadOnly Property ColumnWidth As Double
            Get
                Return CDbl(_columnWidth.Value)
            End Get
        End Property
    End Class
End Namespace
