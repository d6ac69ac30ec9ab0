Imports Autodesk.Revit.DB
Imports Tallenex.Mui

Namespace Global.ZenneNia.Extentions.BID
    ''' <summary>
    ''' Lets the user choose one category, or several with multiSelect, among the model categories
    ''' that have elements in the document or its linked documents. Preselected categories start
    ''' checked or selected.
    ''' </summary>
    Public Class ModifyElementsCategories
        Inherits System.Windows.Forms.Form

        Public multiSelect As Boolean
        Public preselectedCategories As List(Of Category)
        Public selectedCategories As List(Of Category)

        Private ReadOnly _document As Document
        ''' <summary>
        ''' CheckOnClick lets a single click toggle a box, and IntegralHeight off lets the docked
        ''' list fill its space exactly instead of snapping to whole items.
        ''' </summary>
        Private ReadOnly _list As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
        ''' <summary>
        ''' Setting DialogResult on the buttons closes the dialog with that result without click
        ''' handlers, which ShowDialog in PromptSelectCategory reads.
        ''' </summary>
        Private ReadOnly _buttonOk As New Button With {.Name = "buttonOK", .Text = "OK", .DialogResult = DialogResult.OK}
        Private ReadOnly _buttonCancel As New Button With {.Name = "buttonCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

        Public Sub New(ByVal document As Document)
            _document = document
            Text = Localization.GetString("buttonSelectCategory")
            Size = New System.Drawing.Size(360, 480)
            StartPosition = FormStartPosition.CenterScreen
            MinimizeBox = False
            ShowInTaskbar = False
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            ' With right-to-left flow the first control, Cancel, sits at the far right and OK to
            ' its left.
            buttons.Controls.AddRange(New Control() {_buttonCancel, _buttonOk})
            Controls.Add(_list)
            ' The bottom panel, added after the fill-docked list, is docked first, so the list
            ' takes only the space above the buttons.
            Controls.Add(buttons)
            AcceptButton = _buttonOk
            CancelButton = _buttonCancel
            AddHandler _list.ItemCheck, AddressOf List_ItemCheck
        End Sub

        ''' <summary>True when the user confirmed at least one category.</summary>
        Public Function PromptSelectCategory() As Boolean
            ' The list is rebuilt on every call, so it follows the current documents and
            ' preselection.
            FillCategories()
            ' The list is reset before the dialog opens, so a cancel leaves it empty rather than
            ' holding an earlier choice.
            selectedCategories = New List(Of Category)
            If ShowDialog() <> DialogResult.OK Then Return False
            ' CheckedItems follow list order, so the result comes out sorted by category name.
            For Each item As CategoryItem In _list.CheckedItems
                selectedCategories.Add(item.Category)
            Next
            Return selectedCategories.Count > 0
        End Function

        Private Sub FillCategories()
            _list.Items.Clear()
            ' Keying by integer id merges a category met in the host and in linked documents into
            ' one entry; the first Category object found is kept.
            Dim found As New Dictionary(Of Integer, Category)
            For Each doc As Document In TelveTor.ElementUtils.DocumentUtils.GetAllDocuments(_document)
                For Each element As Element In New FilteredElementCollector(doc).WhereElementIsNotElementType()
                    Dim category = element.Category
                    ' Elements with no category and categories that are not model categories are
                    ' skipped.
                    If category Is Nothing OrElse category.CategoryType <> CategoryType.Model Then Continue For
                    If Not found.ContainsKey(category.Id.IntegerValue) Then found.Add(category.Id.IntegerValue, category)
                Next
            Next
            Dim preselected As New HashSet(Of Integer)
            If preselectedCategories IsNot Nothing Then
                For Each category In preselectedCategories
                    If category IsNot Nothing Then preselected.Add(category.Id.IntegerValue)
                Next
            End If
            For Each category In found.Values.OrderBy(Function(c) c.Name)
                Dim index = _list.Items.Add(New CategoryItem(category))
                ' Without multiSelect only the first preselected category in name order is
                ' checked, since later ones see a non-zero checked count.
                If preselected.Contains(category.Id.IntegerValue) AndAlso (multiSelect OrElse _list.CheckedItems.Count = 0) Then
                    _list.SetItemChecked(index, True)
                End If
            Next
        End Sub

        ''' <summary>Without multiSelect, checking a category clears the others.</summary>
        Private Sub List_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
            ' Unchecking, including the SetItemChecked(False) calls below re-entering this
            ' handler, returns here at once.
            If multiSelect OrElse e.NewValue <> CheckState.Checked Then Return
            ' The indices are copied first because unchecking changes CheckedIndices while it is
            ' looped over.
            For Each index As Integer In _list.CheckedIndices.Cast(Of Integer)().ToList()
                If index <> e.Index Then _list.SetItemChecked(index, False)
            Next
        End Sub

        Private Class CategoryItem
            Public ReadOnly Category As Category

            Public Sub New(ByVal category As Category)
                Me.Category = category
            End Sub

            Public Overrides Function ToString() As String
                ' The list shows each item by the category name.
                Return Category.Name
            End Function
        End Class
    End Class
End Namespace
