' A user control where the user picks and orders filter levels in a checked ListView, then
' confirms or cancels. Each item's Name keeps its untranslated key and its Text shows the result
' of Translate, so lookups such as Items(key) work whatever the display text is. The constructor
' checks items from a fixed default pattern. Callers may then reorder items (SetSelectedLevels),
' remove them (HideLevels) or pin them checked at the bottom (FixCategories), and they read the
' checked keys back through SelectedFilter. Pinned items are tracked by position, so the move
' buttons and the list's selection and check handlers consult the positions recorded at the time
' of the FixCategories call.
Imports System.Windows.Forms
Imports ZenneNia.Extentions.VB.PelreLiaSerialization
Class ElementFilterControl

#Region "Fields"
    Private _fixedIndices As List(Of Integer)
    Private Shared ReadOnly filterLevelNames As String() = {"Document", "Functionality", "HostFamily", "HostType", _
     "Category", "Level", "Family", "Type", "RoomName", "RoomNumber", "Department", "ZoneName", "SpaceName", "SpaceNumber", "Phase", "Id"}

    ''' <summary>
    ''' Applied by position in SetDefaultValues, so entry i sets the check state of list item i. The
    ''' list therefore needs at least as many items as this array has entries, or Items(i) throws.
    ''' </summary>
    Private Shared ReadOnly filterLevelSelected As Boolean() = {False, False, False, False, True, True, False, False, False, False, False, False, False, _
                                                                False, False, False}
    Event OkClicked As EventHandler
    Event CancelClicked As EventHandler
    Event SelectionChanged As EventHandler
#End Region

#Region "Constructor"
    Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        For Each item As ListViewItem In filterLevelList.Items
            Dim itemText As String = item.Text
            ' Copies the untranslated text into Name before Text is replaced, so keyed lookups
            ' elsewhere keep matching the original level names.
            item.Name = item.Text
            item.Text = itemText.Translate
        Next
        SetDefaultValues()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The setter only ever enlarges the control, and only when neither dimension shrinks: with
    ''' Size 200x100, a value of 300x80 is ignored because the height would drop.
    ''' </summary>
    Private Property MinimumSize As Size
        Get
            Return Size
        End Get
        Set(ByVal value As Size)
            If Size.Height <= value.Height AndAlso Size.Width <= value.Width Then
                Size = value
            End If
        End Set
    End Property
    Public Property OkButtonText As String
        Get
            Return saveFilterButton.Text
        End Get
        Set(ByVal value As String)
            saveFilterButton.Text = value
        End Set
    End Property
    Public Property CancelButtonText As String
        Get
            Return btCancel.Text
        End Get
        Set(ByVal value As String)
            btCancel.Text = value
        End Set
    End Property
    Public Property CancelButtonVisible As Boolean
        Get
            Return btCancel.Visible
        End Get
        Set(ByVal value As Boolean)
            btCancel.Visible = value
        End Set
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Pins each named item checked and greyed at the bottom of the list in the given order, then
    ''' records the final positions. A Nothing argument leaves everything unchanged.
    ''' </summary>
    Public Sub FixCategories(fixedCategories As IList(Of String))
        If fixedCategories IsNot Nothing Then
            _fixedIndices = New List(Of Integer)
            For Each fixedCategory As String In fixedCategories

                Dim element As ListViewItem = filterLevelList.Items(fixedCategory)
                If element IsNot Nothing Then

                    element.ForeColor = SystemColors.InactiveCaptionText
                    element.Checked = True
                    ' Worked example with {"A","B"} and 16 items. For "A", count = 2-1-0 = 1 and
                    ' index = 16-1-1 = 14; after the removal 15 items remain, so it is inserted at
                    ' 14. For "B", count = 0 and index = 15, which equals the new Count, so it is
                    ' appended.
                    Dim count As Integer = fixedCategories.Count - 1 - fixedCategories.IndexOf(element.Name)
                    Dim index As Integer = filterLevelList.Items.Count - 1 - count
                    filterLevelList.Items.Remove(element)
                    ' Insert cannot take an index equal to Count, so the last slot is reached with
                    ' Add.
                    If index = filterLevelList.Items.Count Then
                        filterLevelList.Items.Add(element)
                    Else
                        filterLevelList.Items.Insert(index, element)
                    End If
                End If
            Next
            ' These are positions, not names, taken once every fixed item has moved. ItemCheck and
            ' SelectedIndexChanged compare them with the current positions.
            For Each fixedCategory As String In fixedCategories
                Dim fixedItem As ListViewItem = filterLevelList.Items(fixedCategory)
                If fixedItem IsNot Nothing Then _fixedIndices.Add(fixedItem.Index)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Unchecks everything, then moves each key to the top, checked and translated. Walking
    ''' backwards while inserting at 0 keeps the caller's order: {"Level","Category"} first puts
    ''' Category at 0, then Level above it.
    ''' </summary>
    Public Sub SetSelectedLevels(filter As IEnumerable(Of String))
        If filter IsNot Nothing Then
            For Each item As ListViewItem In Me.filterLevelList.Items
                item.Checked = False
            Next
            For i As Integer = filter.Count - 1 To 0 Step -1
                filterLevelList.Items.Remove(filterLevelList.Items(filter(i)))
                Dim level As String = filter(i)
                Dim translate As String = level.Translate
                ' The item is rebuilt with filter(i) as its key, so SelectedFilter and later keyed
                ' lookups still find it.
                filterLevelList.Items.Insert(0, filter(i), translate, String.Empty).Checked = True
            Next
        End If
    End Sub

    Public Sub SetSelectedLevels(fieldList As List(Of String), filter As List(Of String))
        If filter IsNot Nothing Then
            For Each item As ListViewItem In Me.filterLevelList.Items
                item.Checked = False
            Next
            For i As Integer = filter.Count - 1 To 0 Step -1
                filterLevelList.Items.Remove(filterLevelList.Items(filter(i)))
                ' Same as the other overload, except the display text is the raw key instead of a
                ' translated one.
                filterLevelList.Items.Insert(0, filter(i), filter(i), String.Empty).Checked = True
            Next
        End If
    End Sub

    Public Sub HideLevels(hiddenCategories As IEnumerable(Of String))
        If hiddenCategories IsNot Nothing Then
            For Each col1 As String In hiddenCategories
                filterLevelList.Items.Remove(filterLevelList.Items(col1))
            Next
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns Names, not display text, in the order the checked items sit in the list, so the
    ''' user's reordering carries through to the caller.
    ''' </summary>
    Public ReadOnly Property SelectedFilter As List(Of String)
        Get
            Dim list As New List(Of String)
            For Each i As Integer In filterLevelList.CheckedIndices
                list.Add(filterLevelList.Items(i).Name)
            Next
            Return list
        End Get
    End Property
#Region "Private Methods"
    Private Sub SetDefaultValues()
        For i As Integer = 0 To filterLevelSelected.Count - 1
            filterLevelList.Items(i).Checked = filterLevelSelected(i)
        Next
    End Sub

    ''' <summary>
    ''' Each selected item is removed and reinserted one slot higher and reselected. The first item
    ''' stays where it is.
    ''' </summary>
    Private Sub moveUpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btMoveUp.Click
        For Each selItem As ListViewItem In filterLevelList.SelectedItems
            If selItem.Index > 0 Then
                Dim ind As Integer = selItem.Index
                Dim item As ListViewItem = selItem
                filterLevelList.Items.RemoveAt(ind)
                filterLevelList.Items.Insert(ind - 1, item).Selected = True
            End If
        Next

    End Sub

    Private Sub moveDownButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btMoveDown.Click
        ' Walks the selection from last to first so that lower items move first and adjacent
        ' selected items keep their relative order. A move is refused when the slot below belongs
        ' to a pinned item: with pinned positions 14 and 15, an item at 13 stays put.
        For i As Integer = filterLevelList.SelectedItems.Count - 1 To 0 Step -1
            Dim selItem As ListViewItem = filterLevelList.SelectedItems(i)
            If selItem.Index < filterLevelList.Items.Count - 1 AndAlso _
                (_fixedIndices Is Nothing OrElse Not _fixedIndices.Contains(selItem.Index + 1)) Then
                Dim ind As Integer = selItem.Index
                Dim item As ListViewItem = selItem
                filterLevelList.Items.RemoveAt(ind)
                filterLevelList.Items.Insert(ind + 1, item).Selected = True
            End If
        Next

    End Sub

    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        RaiseEvent CancelClicked(Me, New EventArgs)
    End Sub

    Private Sub saveFilterButton_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles saveFilterButton.Click
        RaiseEvent OkClicked(Me, New EventArgs)
    End Sub


    Private Sub filterLevelList_SelectedIndexChanged(ByVal sender As System.Object, _
                                                     ByVal e As System.EventArgs) Handles filterLevelList.SelectedIndexChanged
        ' Drops pinned positions from the selection so the move buttons never act on them.
        ' Enabling then reflects only what remains selected.
        If _fixedIndices IsNot Nothing Then
            For Each index As Integer In _fixedIndices
                If filterLevelList.SelectedIndices.Contains(index) Then
                    filterLevelList.SelectedIndices.Remove(index)
                End If
            Next
        End If
        btMoveDown.Enabled = filterLevelList.SelectedIndices.Count > 0

        btMoveUp.Enabled = filterLevelList.SelectedIndices.Count > 0

    End Sub
    Private Sub filterLevelList_ItemChecked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles filterLevelList.ItemChecked
        ' Confirming is allowed only while at least one level is checked.
        saveFilterButton.Enabled = SelectedFilter.Count > 0
        RaiseEvent SelectionChanged(Me, New EventArgs)
    End Sub
    Private Sub filterLevelList_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles filterLevelList.ItemCheck
        ' Keeps pinned positions checked: an attempt to uncheck index 15 when 15 is pinned is
        ' turned back to Checked before the change applies.
        If _fixedIndices IsNot Nothing AndAlso _fixedIndices.Contains(e.Index) Then
            e.NewValue = CheckState.Checked
        End If
    End Sub

    ''' <summary>
    ''' This second OK/Cancel pair raises the same events as saveFilterButton and btCancel, so
    ''' subscribers cannot tell which button was pressed.
    ''' </summary>
    Private Sub buttonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOK.Click
        RaiseEvent OkClicked(Me, New EventArgs)
    End Sub

    Private Sub buttonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonCancel.Click
        RaiseEvent CancelClicked(Me, New EventArgs)
    End Sub

#End Region

End Class
