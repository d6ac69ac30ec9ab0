''' <summary>
''' Shows a grid of rules that RulesConfiguration loads and binds, with a tree beside it that groups
''' those rules by the fields chosen in the grouping filter. Init must run first, because it clears
''' the grid, loads and binds the configuration, and builds the tree root; InitFormData then reads
''' the hosting form's caption and locks the grid. Each tree node carries TreeViewNodeCommands in
''' its Tag: a Filter command holds a DataView row-filter expression, and a GetChildFields command
''' holds the group-field level whose values become the node's children, built on first expansion.
''' Selecting a node hides every grid row outside its filter. F10 switches EditMode, which controls
''' the grid's ReadOnly flag, the form caption and the copy menu, while row defaults, validation and
''' copying are handed to RulesConfiguration.
''' </summary>
Class ConfigureRulesControl
    Inherits System.Windows.Forms.UserControl


    Private _uiApp As Autodesk.Revit.UI.UIApplication
    Private _isLoaded As Boolean = False
    ''' <summary>
    ''' Each filter rebuild creates a new instance and hands filter and filterSelected to its
    ''' GetFilter before they are used.
    ''' </summary>
    Private _controlerGroupingConfiguration As GroupingConfiguration

    Private filter As Common.Controls.DataSerializations.ElementFilter
    Private filterSelected As Common.Controls.DataSerializations.ElementFilterSelected
    Private _mainNode As TreeNode
    ''' <summary>
    ''' Ordered group field names, where the index is the level stored in a GetChildFields command,
    ''' so level 0 fills the root's children, level 1 their children, and so on.
    ''' </summary>
    Private _groupFields As List(Of String)

    Private _parentForm As Form
    Private _parentFormCaption As String
    Private _editModePostfix As String
    Friend RulesConfiguration As RulesConfiguration
    ''' <summary>
    ''' Starts ReadOnly to match the grid being set read-only in InitFormData, and F10 flips it.
    ''' </summary>
    Friend EditMode As ControlEditMode = VB.ConfigureRulesControl.ControlEditMode.ReadOnly

    Friend Enum ControlEditMode
        Edit = 1
        [ReadOnly]
    End Enum

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        If Not DesignMode Then
            ' Skipped at design time so the designer shows the control without localized texts.
            Tallenex.Mui.Localization.SetControlsText(Me)
        End If
        TelveTor.Utilities.DgvUtils.SetComboBoxCellMembers(dgData)

    End Sub

    Public Sub Init(ByVal uiApp As Autodesk.Revit.UI.UIApplication, ByVal CoreLIBRARY_LOCATION As String, Optional ByVal fileName As String = Nothing)
        ' Kept False while the grid is rebuilt and bound, so CellValueChanged ignores the changes
        ' that binding fires.
        _isLoaded = False
        dgData.Rows.Clear()
        dgData.Columns.Clear()


        _uiApp = uiApp
        RulesConfiguration = RulesConfiguration.init(_uiApp, CoreLIBRARY_LOCATION, fileName)
        ' If loading gives no configuration, the method returns with _isLoaded still False, so
        ' value-change handling stays off.
        If RulesConfiguration Is Nothing Then Exit Sub
        RulesConfiguration.SetDataSource(dgData)

        ' True makes InitFilterGroups read a fresh grouping filter before it builds the tree.
        InitFilterGroups(True)


        SetMultilanguage()


        _isLoaded = True

    End Sub

    ''' <summary>
    ''' Call after the control sits on a form, since FindForm returns the hosting form, whose
    ''' caption is kept so F10 can restore it after edit mode.
    ''' </summary>
    Public Sub InitFormData()
        _parentForm = Me.FindForm
        _parentFormCaption = _parentForm.Text
        _editModePostfix = Tallenex.Mui.Localization.GetString("labelEditMode")

        dgData.ReadOnly = True
    End Sub

    Private Sub SetMultilanguage()
        menuItemCopy.Text = Tallenex.Mui.Localization.GetString("menuItemCopy")
        menuItemDelete.Text = Tallenex.Mui.Localization.GetString("menuItemDelete")
    End Sub

    Friend Sub SaveData()
        RulesConfiguration.Serialize(dgData)
    End Sub

    Friend Sub SaveData(ByVal fileName As String)
        RulesConfiguration.Serialize(dgData, fileName)
    End Sub

    ''' <summary>
    ''' Only edits in the DistributionBy column are passed to RulesConfiguration, and any exception
    ''' it throws is ignored.
    ''' </summary>
    Private Sub dgData_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgData.CellValueChanged
        If _isLoaded = False Then Exit Sub
        Try
            If dgData.Columns(e.ColumnIndex).Name = "DistributionBy" Then RulesConfiguration.SetDistributionBy(dgData.Rows(e.RowIndex))
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Because this handler exists, DataGridView treats its data errors as handled and shows no
    ''' default error dialog.
    ''' </summary>
    Private Sub dgData_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgData.DataError
    End Sub

    ''' <summary>
    ''' When typing into the placeholder row adds a new placeholder after it, the event reports the
    ''' new index, so defaults go to the row above: an event at index 3 fills row 2.
    ''' </summary>
    Private Sub dgData_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles dgData.RowsAdded
        If e.RowIndex > 0 Then
            RulesConfiguration.SetDefaultValues(dgData.Rows(e.RowIndex - 1))
        End If

    End Sub

    ''' <summary>
    ''' The placeholder new row is skipped, and a failed CheckRow cancels validation so focus stays
    ''' on the invalid row.
    ''' </summary>
    Private Sub dgData_RowValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles dgData.RowValidating
        Try
            If dgData.Rows(e.RowIndex).IsNewRow = False Then
                e.Cancel = Not RulesConfiguration.CheckRow(dgData.Rows(e.RowIndex))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub miCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuItemCopy.Click
        If dgData.SelectedRows.Count = 1 Then RulesConfiguration.CopyRow(dgData.SelectedRows(0))
    End Sub

    ''' <summary>
    ''' Copy needs exactly one selected row and delete needs at least one, and copy alone is also
    ''' disabled in read-only mode.
    ''' </summary>
    Private Sub cmData_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmData.Opening
        If dgData.SelectedRows.Count = 1 Then menuItemCopy.Enabled = True Else menuItemCopy.Enabled = False
        If dgData.SelectedRows.Count > 0 Then menuItemDelete.Enabled = True Else menuItemDelete.Enabled = False

        If EditMode = ControlEditMode.ReadOnly Then menuItemCopy.Enabled = False
    End Sub

    Private Sub btConfigureGrouping_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonConfigureGrouping.Click

        Dim fullCaption = Me.Text

        ' The filter is reloaded before the dialog opens, so the dialog starts from the stored
        ' grouping.
        _controlerGroupingConfiguration = New GroupingConfiguration
        _controlerGroupingConfiguration.GetFilter(filter, filterSelected)


        Dim ubyId = filterSelected.GetMaxSelectedByDeep
        UtilitiesVB.SetCaptions(filter)

        Dim configureGroupingForm As New Global.ZenneNia.Extentions.BIDGUI.Forms.FormConfgirueGrouping(filter, filterSelected, buttonConfigureGrouping.Text)

        configureGroupingForm.ShowDialog()

        If configureGroupingForm.DialogResult = Windows.Forms.DialogResult.OK Then
            ' False keeps the filter the dialog just edited rather than reading it again.
            InitFilterGroups(False)
        End If
        configureGroupingForm.Dispose()

        Me.Text = fullCaption
    End Sub

    ''' <summary>
    ''' Makes every row visible and resets the tree to one root whose filter is empty, which matches
    ''' all rows, and whose child level is 0.
    ''' </summary>
    Private Sub InitFilterGroups(ByVal initFilter As Boolean)
        Dim fullCaption = Me.Text
        If initFilter Then

            _controlerGroupingConfiguration = New GroupingConfiguration
            _controlerGroupingConfiguration.GetFilter(filter, filterSelected)
        End If

        MyBid.SetAllRowsVisibe(dgData, True)
        _groupFields = filter.DeserializeSelected.Fields

        tvFilterData.Nodes.Clear()
        _mainNode = tvFilterData.Nodes.Add(Tallenex.Mui.Localization.GetString("labelRules"))

        Dim nodeCommands As New TreeViewNodeCommands(TreeViewNodeCommandType.Filter, "")
        nodeCommands.AddCommand(TreeViewNodeCommandType.GetChildFields, 0)

        _mainNode.Tag = nodeCommands
        ' A placeholder child makes the root expandable, and BeforeExpand replaces it with the
        ' real group nodes.
        _mainNode.Nodes.Add("******")

        _mainNode.Expand()

        Me.Text = fullCaption

    End Sub

    ''' <summary>
    ''' Selected indexes are sorted in descending order so each removal leaves the lower indexes
    ''' untouched: with rows 2 and 5 selected, row 5 goes first and row 2 stays at index 2.
    ''' </summary>
    Private Sub miDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuItemDelete.Click
        Dim DT = New DataTable
        DT.Columns.Add("index", GetType(Integer))

        For Each Dgr As DataGridViewRow In dgData.SelectedRows
            DT.Rows.Add(Dgr.Index)
        Next

        Dim DVSelected As New DataView(DT, "", "index desc", DataViewRowState.CurrentRows)
        For Each DRV In DVSelected
            dgData.Rows.RemoveAt(DRV("index"))
        Next


    End Sub

    ''' <summary>
    ''' For a Filter command, the grid is copied to a DataTable, the node's expression is applied,
    ''' and the __RowIndex value of each matching row is used to show that grid row after all rows
    ''' were hidden.
    ''' </summary>
    Private Sub tvFilterData_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvFilterData.AfterSelect
        Dim nd = e.Node
        Dim treeCmnds As TreeViewNodeCommands

        If nd.Tag IsNot Nothing AndAlso TypeOf nd.Tag Is TreeViewNodeCommands Then
            treeCmnds = CType(nd.Tag, TreeViewNodeCommands)

            If treeCmnds.Commands IsNot Nothing Then

                For Each cmnd In treeCmnds.Commands
                    Select Case cmnd.Type
                        Case TreeViewNodeCommandType.Filter

                            Dim DT = RulesConfiguration.ToDataTable(dgData)

                            DT.DefaultView.RowFilter = cmnd.Value

                            Try
                                MyBid.SetAllRowsVisibe(dgData, False)
                                For Each drv In DT.DefaultView
                                    dgData.Rows(drv("__RowIndex")).Visible = True
                                Next
                            Catch ex As Exception

                            End Try



                    End Select

                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a node's children from the distinct values of the group field at the node's level,
    ''' taken from the rows that pass the node's own filter.
    ''' </summary>
    Private Sub tvFilterData_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvFilterData.BeforeExpand
        Dim nd = e.Node
        Dim treeCmnds As TreeViewNodeCommands
        Dim rowFilterCmnd As TreeViewNodeCommand
        Dim getChildCommand As TreeViewNodeCommand
        If nd.Tag IsNot Nothing AndAlso TypeOf nd.Tag Is TreeViewNodeCommands Then
            treeCmnds = CType(nd.Tag, TreeViewNodeCommands)

            If treeCmnds.Commands IsNot Nothing Then

                Dim rowFilterCmndValue As String = ""
                rowFilterCmnd = treeCmnds.GetCommand(TreeViewNodeCommandType.Filter)
                If rowFilterCmnd IsNot Nothing Then
                    rowFilterCmndValue = rowFilterCmnd.Value
                End If

                getChildCommand = treeCmnds.GetCommand(TreeViewNodeCommandType.GetChildFields)

                If getChildCommand IsNot Nothing Then

                    Dim DT = RulesConfiguration.ToDataTable(dgData)
                    Dim DV As New DataView(DT, rowFilterCmndValue, "", DataViewRowState.CurrentRows)

                    ' Clears the placeholder child before the real nodes are added.
                    nd.Nodes.Clear()
                    Dim groupFieldLevel As Integer = getChildCommand.Value

                    Dim groupFieldName = _groupFields(groupFieldLevel)
                    Dim DT2 = DV.ToTable(True, groupFieldName)
                    For Each dr2 As DataRow In DT2.Rows
                        ' The clause selecting this one value becomes part of the child's filter.
                        Dim rowFilterChild As String = MyDataSet.GetString4RowFilter(groupFieldName, dr2(groupFieldName))

                        DV.RowFilter = rowFilterChild

                        ' Rows with an empty value for this field get no node.
                        If String.IsNullOrEmpty(dr2(groupFieldName)) Then

                        Else
                            Dim ndText As String = dr2(groupFieldName)
                            Dim rowFilter As String = rowFilterCmndValue
                            ' Child filters add to the parent's filter, so parent expression P and
                            ' value clause C give "P AND C", while under the root's empty filter
                            ' the child filter is just C.
                            If rowFilterCmndValue <> "" Then rowFilter &= " AND "
                            rowFilter &= rowFilterChild

                            Dim nodeNew As TreeNode = nd.Nodes.Add(ndText)

                            Dim newNodeCommand As New TreeViewNodeCommands(TreeViewNodeCommandType.Filter, rowFilter)

                            ' Nodes below the last group field get an ActiveNode command and no
                            ' placeholder, so they cannot be expanded.
                            If groupFieldLevel < _groupFields.Count - 1 Then
                                newNodeCommand.AddCommand(TreeViewNodeCommandType.GetChildFields, groupFieldLevel + 1)
                                nodeNew.Nodes.Add("*****")
                            Else
                                newNodeCommand.AddCommand(TreeViewNodeCommandType.ActiveNode, True)
                            End If


                            nodeNew.Tag = newNodeCommand

                        End If

                    Next

                    ' Removing the command means a later expansion keeps the children built here
                    ' instead of building them again.
                    treeCmnds.RemoveCommand(getChildCommand)

                End If
            End If
        End If ' nd.Tag IsNot Nothing
    End Sub

    ''' <summary>
    ''' F10 switches between read-only and edit mode, updating the grid and adding the localized
    ''' edit label to the stored form caption or removing it.
    ''' </summary>
    Private Sub dgData_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgData.KeyUp
        Select Case e.KeyCode
            Case Keys.F10
                Select Case EditMode
                    Case VB.ConfigureRulesControl.ControlEditMode.Edit
                        EditMode = VB.ConfigureRulesControl.ControlEditMode.ReadOnly
                        _parentForm.Text = _parentFormCaption
                        dgData.ReadOnly = True
                    Case VB.ConfigureRulesControl.ControlEditMode.ReadOnly
                        EditMode = VB.ConfigureRulesControl.ControlEditMode.Edit
                        _parentForm.Text = _parentFormCaption & " : " & _editModePostfix
                        dgData.ReadOnly = False
                End Select
        End Select
    End Sub
End Class
