' Shows a RuleParameterSet as an editable grid inside a user control. Init binds the grid to a
' table built from the set, configures and localizes its columns, then calls InitData and
' FormRuleParameters_Shown in that order. InitData gives each parameter its cell type, read-only
' state, visibility and tooltip, matching parameter r to grid row r. FormRuleParameters_Shown then
' hides fixed parameters and replays value changes for connection type and intersection category
' through the InsertElementsControler, which also applies the final formatting.
' RefreshParameterSet writes edits from the table back into the set.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports Elsehemy
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports Tallenex.Mui

Friend Class UserControlRuleParameters
    Inherits UserControl

    Public ParameterSet As RuleParameterSet

    ''' <summary>
    ''' Set only at the end of InitData, so it stays False while cells are being replaced during
    ''' setup.
    ''' </summary>
    Protected _isLoaded As Boolean = False

    ''' <summary>
    ''' The table bound to the grid; RefreshParameterSet hands this same table back to the parameter
    ''' set.
    ''' </summary>
    Private _data As DataTable
    ''' <summary>
    ''' When True, parameters that offer key values cannot be edited in the grid.
    ''' </summary>
    Private _keyValueReadOnly As Boolean

    Friend InsertElementsControler As InsertElementsControler

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Must be called before the control is used; without it the grid has no data and
    ''' InsertElementsControler is Nothing.
    ''' </summary>
    Public Sub Init(oParameterSet As RuleParameterSet, _
                    controler As InsertElementsControler, _
                    Optional formText As String = Nothing,
                    Optional columnHeadersVisible As Boolean = True,
                    Optional keyValueReadOnly As Boolean = False)
        Me.InsertElementsControler = controler

        Me.ParameterSet = oParameterSet

        Me._data = ParameterSet.ToDataTable(Nothing)

        ' Clearing the binding first makes the grid rebuild its columns from the new table.
        Me.dgData.DataSource = Nothing
        Me.dgData.DataSource = Me._data

        ' The Name and RuleParameter columns stay hidden; the RuleParameter column holds the
        ' parameter object that FormRuleParameters_Shown reads back for each row.
        Me.dgData.Columns("Name").Visible = False
        Me.dgData.Columns("Name").ReadOnly = True
        Me.dgData.Columns("RuleParameter").Visible = False
        Me.dgData.Columns("RuleParameter").ReadOnly = True

        Me.dgData.Columns("Caption").ReadOnly = True
        Me.dgData.Columns("Value").ReadOnly = False

        Me.dgData.ColumnHeadersVisible = columnHeadersVisible

        ' Saved widths are applied with auto-sizing off and Fill is turned on again afterwards; a
        ' width of 10 or less, such as 0, keeps the grid's own width.
        Me.dgData.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        If oParameterSet.CaptionWidth > 10 Then
            Me.dgData.Columns("Caption").Width = oParameterSet.CaptionWidth
        End If
        If oParameterSet.ValueWidth > 10 Then
            Me.dgData.Columns("Value").Width = oParameterSet.ValueWidth
        End If
        Me.dgData.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' Sets a localized Text first, so a formText passed in replaces it.
        Me.SetMultilanguage()

        If Not formText Is Nothing Then
            Me.Text = formText
        End If

        Me._keyValueReadOnly = keyValueReadOnly

        ' InitData has to run first, because the controller calls below work on the final cell
        ' types.
        Me.InitData()
        Me.FormRuleParameters_Shown()
    End Sub

    ''' <summary>
    ''' A localization failure leaves the default text and headers in place.
    ''' </summary>
    Private Sub SetMultilanguage()
        Try
            Me.Text = Localization.GetString("labelRuleParameters")

            Me.dgData.Columns("Caption").HeaderText = Localization.GetString("labelRuleParameter")
            Me.dgData.Columns("Value").HeaderText = Localization.GetString("labelValue")
        Catch ex As System.Exception
        End Try
    End Sub

    Friend Sub RefreshParameterSet()
        Me.ParameterSet.Refresh(Me._data, Nothing)
    End Sub

    ''' <summary>
    ''' Assumes the grid rows appear in the same order as RuleParameters, so row r shows parameter
    ''' r.
    ''' </summary>
    Private Sub InitData()
        If Me.dgData.Rows.Count > 0 Then
            Me.dgData.CurrentCell = Me.dgData.Rows(0).Cells("Value")
        End If

        For r As Integer = 0 To Me.ParameterSet.RuleParameters.Count - 1
            ' The data type is set before it is tested below.
            Me.ParameterSet.RuleParameters(r).SetDataType()

            If Me.ParameterSet.RuleParameters(r).DataType.Equals(GetType(Boolean)) Then
                ' Boolean parameters get a check box in place of the default text cell.
                Me.dgData.Rows(r).Cells("Value") = New DataGridViewCheckBoxCell()

            ElseIf (Not Me.ParameterSet.RuleParameters(r).KeyValues Is Nothing) AndAlso _
                Me.ParameterSet.RuleParameters(r).KeyValues.Count > 0 Then

                ' Parameters with key values get their choices on the Value cell from the
                ' parameter itself.
                Me.ParameterSet.RuleParameters(r).SetDataSource(Me.dgData.Rows(r).Cells("Value"))
                If Me._keyValueReadOnly Then
                    Me.dgData.Rows(r).Cells("Value").ReadOnly = True
                End If

                Try
                    ' The cast throws when the cell is not a combo box; the catch skips the
                    ' display-style step in that case.
                    Dim ComboBoxCell As DataGridViewComboBoxCell = CType(Me.dgData.Rows(r).Cells("Value"), DataGridViewComboBoxCell)
                    If Not ComboBoxCell Is Nothing Then

                        ' Only manually added parameters show a drop-down button; for the others
                        ' the cell shows no button.
                        If Me.ParameterSet.RuleParameters(r).ManualyAdded Then
                            ComboBoxCell.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
                        Else
                            ComboBoxCell.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                        End If
                    End If
                Catch ex As System.Exception
                End Try
            End If

            If Me.ParameterSet.RuleParameters(r).Hidden Then
                ' Selection and the current cell are cleared so that the row being hidden is not
                ' the current one.
                Me.dgData.ClearSelection()
                Me.dgData.CurrentCell = Nothing
                Me.dgData.Rows(r).Visible = False
            End If

            If Not String.IsNullOrWhiteSpace(Me.ParameterSet.RuleParameters(r).ToolTipDescription) Then
                For Each Cell As DataGridViewCell In Me.dgData.Rows(r).Cells
                    ' Tooltips are attached only to the visible Caption cell. Parameters whose
                    ' names are not listed below get text without a footer image. Mono's grid
                    ' keeps a replaced cell at the row's end, with no column.
                    If Cell.OwningColumn IsNot Nothing AndAlso Cell.OwningColumn.Visible AndAlso Cell.OwningColumn.Name = "Caption" Then

                        ' Tooltips are set only when IsSmartHangers is True.
                        If GlobalConstantsIE.IsSmartHangers Then
                            Dim SuperToolTipInfoWrapper1 As New SuperToolTipInfoWrapper()
                            Dim SuperToolTipInfoWrapper2 As New SuperToolTipInfoWrapper()
                            Dim SuperToolTipInfo2 As New SuperToolTipInfo()

                            SuperToolTipInfo2.BodyText = Me.ParameterSet.RuleParameters(r).ToolTipDescription
                            SuperToolTipInfo2.BodyFont = Me.dgData.Font
                            SuperToolTipInfoWrapper2.SuperToolTipInfo = SuperToolTipInfo2
                            SuperToolTipInfoWrapper2.UseSuperToolTip = True

                            ' Six parameter names get an explanatory footer image under the
                            ' description.
                            Select Case Me.ParameterSet.RuleParameters(r).Name
                                Case "IntersectionCategory"
                                    SuperToolTipInfo2.FooterImage = My.Resources.SmartHangers.IntersectionCategory
                                    SuperToolTipInfo2.ShowFooter = True

                                Case "LayoutRule"
                                    SuperToolTipInfo2.FooterImage = My.Resources.SmartHangers.Layout
                                    SuperToolTipInfo2.ShowFooter = True

                                Case "Offset"
                                    SuperToolTipInfo2.FooterImage = My.Resources.SmartHangers.SideOffset
                                    SuperToolTipInfo2.ShowFooter = True

                                Case "SEExtension"
                                    SuperToolTipInfo2.FooterImage = My.Resources.SmartHangers.SEExtension
                                    SuperToolTipInfo2.ShowFooter = True

                                Case "SEExtensionOption"
                                    SuperToolTipInfo2.FooterImage = My.Resources.SmartHangers.StartEnd
                                    SuperToolTipInfo2.ShowFooter = True

                                Case "ConnectionType"
                                    SuperToolTipInfo2.FooterImage = My.Resources.SmartHangers.ConnectionType
                                    SuperToolTipInfo2.ShowFooter = True
                            End Select

                            Me.sToolTip.SetSuperStuff(Cell, SuperToolTipInfoWrapper2)
                        End If
                    End If
                Next
            End If
        Next

        Me._isLoaded = True
    End Sub

    ''' <summary>
    ''' Left empty so that derived controls can override it to react to edits.
    ''' </summary>
    Protected Overridable Sub dgData_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgData.CellValueChanged
    End Sub

    ''' <summary>
    ''' Called directly from Init rather than from a Shown event.
    ''' </summary>
    Private Sub FormRuleParameters_Shown()
        Try
            Me.dgData.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

            Dim connectionTypeRowIndex As Integer = -1
            Dim intersectionCategoryRowIndex As Integer = -1

            Dim previewUpdated As Boolean = False

            For Each Row As DataGridViewRow In Me.dgData.Rows
                ' A row whose RuleParameter cell cannot be read is skipped without stopping the
                ' other rows.
                Try
                    Dim Parameter As RuleParameter = CType(Row.Cells("RuleParameter").Value, RuleParameter)

                    If Parameter.ManualyAdded Then
                        Row.Cells("Value").ReadOnly = False
                    End If

                    Select Case Parameter.Name
                        ' These four parameters are always hidden, whatever their Hidden flag
                        ' says.
                        Case "DistributionBy", "DistributionOn", "LayoutDirection", "Group"
                            Row.Visible = False

                        Case "ConnectionType"
                            connectionTypeRowIndex = Row.Index

                        Case "IntersectionCategory"
                            intersectionCategoryRowIndex = Row.Index

                    End Select

                Catch ex As System.Exception
                End Try
            Next

            ' Passes the controller the same event arguments a user edit of that row would
            ' produce, so values that depend on the connection type are updated; connection type
            ' is replayed before intersection category.
            If connectionTypeRowIndex >= 0 Then
                Dim e As New DataGridViewCellEventArgs(0, connectionTypeRowIndex)
                Me.InsertElementsControler.ParameterCellValueChanged(Me.dgData, e)

            End If

            If intersectionCategoryRowIndex >= 0 Then
                Dim e As New DataGridViewCellEventArgs(0, intersectionCategoryRowIndex)
                Me.InsertElementsControler.ParameterCellValueChanged(Me.dgData, e)
            End If

            ' Formatting runs last, after hidden rows and replayed values are in place.
            Me.InsertElementsControler.SetParametersFormating(Me.dgData)

        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handling DataError, even with an empty body, keeps the grid from showing its default error
    ''' dialog for values a cell cannot display.
    ''' </summary>
    Private Sub dgData_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgData.DataError

    End Sub

    Private Sub dgData_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles dgData.MouseMove

    End Sub

End Class
