' Shows a rule parameter set as an editable two-column grid and writes the edits back to it when
' OK is pressed. The parameter constructor turns the set into a DataTable and binds it to the
' grid. Each time binding completes, the helper columns are hidden and widths and headers are set.
' Load then swaps in check-box or key-value cells per parameter and hides rows flagged as hidden.
' On OK the table is pushed back into the set, which is saved to its serialization name when that
' name is non-empty.
#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms

Imports Tallenex.Mui
Imports Tallenex.Gui
Imports ZenneNia.Extentions.Common.Serializations
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports ZenneNia.Extentions.Common.Controls

#End Region

''' <summary>
''' FormRuleParameters
''' </summary>
''' <remarks></remarks>
Partial Friend Class FormRuleParameters
    Implements Utilities.F1Help
#Region "Fields"

    ''' <summary>
    ''' The set being edited; both the binding and OK dereference it, so it must be supplied through
    ''' the parameter constructor.
    ''' </summary>
    Public ParameterSet As RuleParameterSet
    ''' <summary>
    ''' Becomes True only at the very end of Load, so derived handlers can tell the cell changes
    ''' made during Load from later user edits.
    ''' </summary>
    Protected _isLoaded As Boolean = False
    ''' <summary>
    ''' Grid rows follow this table's rows, and Load assumes row r belongs to RuleParameters(r).
    ''' </summary>
    Private _data As DataTable
    Private _keyValueReadOnly As Boolean
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()


        ' The designer builds the form through this constructor, so runtime-only setup stops here
        ' in design mode.
        If Me.DesignMode Then Exit Sub
        Localization.SetControlsText(Me)
        AddHandler HelpRequested, AddressOf OpenHelp
        TelveTor.Utilities.DgvUtils.SetComboBoxCellMembers(dgData)
    End Sub
    Public Sub New(ByVal oParameterSet As RuleParameterSet, _
                   Optional ByVal formText As String = Nothing, _
                   Optional ByVal columnHeadersVisible As Boolean = True, _
                   Optional ByVal keyValueReadOnly As Boolean = False)

        Me.New()

        Me.ParameterSet = oParameterSet

        ' Edits stay in this table until OK calls Refresh.
        _data = ParameterSet.ToDataTable(Nothing)
        dgData.DataSource = _data

        dgData.ColumnHeadersVisible = columnHeadersVisible

        ' Sets the localized title first, so a supplied formText replaces it.
        SetMultilanguage()
        If formText IsNot Nothing Then Me.Text = formText
        ' Stored before Load runs, which is where the key-value cells read it.
        _keyValueReadOnly = keyValueReadOnly

    End Sub

#End Region

#Region "Methods"


    Private Sub SetMultilanguage()
        ' A failed lookup is swallowed, which keeps the title from the designer.
        Try
            Me.Text = Localization.GetString("labelRuleParameters")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets the columns up after each binding: the grid also makes its columns anew once it is shown.
    ''' </summary>
    Private Sub dgData_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgData.DataBindingComplete
        dgData.Columns("Name").Visible = False
        dgData.Columns("Name").ReadOnly = True
        dgData.Columns("RuleParameter").Visible = False
        dgData.Columns("RuleParameter").ReadOnly = True
        dgData.Columns("Caption").ReadOnly = True
        dgData.Columns("Value").ReadOnly = False

        ' Widths of 10 or less count as unset, e.g. a CaptionWidth of 8 keeps the grid's default
        ' width.
        If ParameterSet.CaptionWidth > 10 Then
            dgData.Columns("Caption").Width = ParameterSet.CaptionWidth
        End If

        If ParameterSet.ValueWidth > 10 Then
            dgData.Columns("Value").Width = ParameterSet.ValueWidth
        End If
        dgData.Columns("Caption").HeaderText = Localization.GetString("labelCaption")
        dgData.Columns("Value").HeaderText = Localization.GetString("labelValue")
    End Sub

    Private Sub gCancel_Click(sender As Object, e As EventArgs) Handles buttonCancel.Click
        Me.Close()
    End Sub

    Private Sub gOK_Click(sender As Object, e As EventArgs) Handles buttonOK.Click
        ' Cancel skips this step, so the set keeps its old values even though the table may have
        ' changed.
        ParameterSet.Refresh(_data, Nothing)
        ' Serializes only when the name is neither Nothing nor an empty string.
        If ParameterSet.SerializationName Is Nothing Then
        Else
            If ParameterSet.SerializationName = "" Then
            Else
                ParameterSet.Serialize(ParameterSet.SerializationName)
            End If
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()
    End Sub

    Private Sub fRuleParameters_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If dgData.Rows.Count > 0 Then
            dgData.CurrentCell = dgData.Rows(0).Cells("Value")
        End If

        ' Builds the special cells here instead of in the constructor, because the grid recreates
        ' its columns when it is shown.
        For r = 0 To ParameterSet.RuleParameters.Count - 1
            If ParameterSet.RuleParameters(r).DataType.Equals(GetType(Boolean)) Then
                ' Replacing the cell gives Boolean values a check box in place of a text box.
                dgData.Rows(r).Cells("Value") = New DataGridViewCheckBoxCell()
            Else
                If Not ParameterSet.RuleParameters(r).KeyValues Is Nothing AndAlso
                    ParameterSet.RuleParameters(r).KeyValues.Count > 0 Then

                    ' The parameter fills the cell with its key values.
                    ParameterSet.RuleParameters(r).SetDataSource(
                        dgData.Rows(r).Cells("Value"))
                    If _keyValueReadOnly Then
                        dgData.Rows(r).Cells("Value").ReadOnly = True
                    End If
                End If
            End If

            If ParameterSet.RuleParameters(r).Hidden Then
                ' The grid will not hide the row that holds the current cell, so that cell is
                ' cleared first.
                If dgData.CurrentCell IsNot Nothing AndAlso dgData.CurrentCell.RowIndex = r Then
                    dgData.CurrentCell = Nothing
                End If
                ' Binding is suspended while the row is hidden, because a bound row at the
                ' currency manager's position cannot be made invisible.
                Dim cm As CurrencyManager = CType(dgData.BindingContext(dgData.DataSource), CurrencyManager)
                cm.SuspendBinding()
                dgData.Rows(r).Visible = False
                cm.ResumeBinding()
            End If
        Next

        MyGUI.SetFormLocationByMouse(Me)
        _isLoaded = True
    End Sub

    Protected Overridable Sub dgData_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgData.CellValueChanged
    End Sub

    Public Sub OpenHelp(sender As Object, hlpevent As System.Windows.Forms.HelpEventArgs) Implements Utilities.F1Help.OpenHelp
        Common.ConfigAppDomain.ShowHelp()

    End Sub

#End Region
End Class
