Imports System.Windows.Forms

Partial Public Class InsertElementsControl
    ''' <summary>
    ''' Opens the rule parameters of the double-clicked component in their own dialog. Confirmed
    ''' values come back into the embedded parameter grid, which keeps them for the component's
    ''' rule when it is left.
    ''' </summary>
    Private Sub dgSelectedComponents_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse InsertElementsControler Is Nothing Then Return
        Dim id = CInt(dataGridViewSelectedComponents.Rows(e.RowIndex).Cells("ID").Value)
        Dim item = InsertElementsControler.GetRulesConfigurationItem(id)
        If item Is Nothing Then Return
        Dim parameterSet = InsertElementsControler.GetParameterSetFromRulesConfiguration(item)
        If parameterSet Is Nothing Then Return
        ' A set read back from the rule's saved changes has its data types as text only.
        parameterSet.RuleParameters.ForEach(Sub(p) p.SetDataType())
        Using form As New FormRuleParameters(parameterSet)
            AddHandler form.Shown, AddressOf FormRuleParameters_Shown
            AddHandler form.dgData.CellValueChanged, AddressOf InsertElementsControler.FormRuleParameters_CellValueChanged
            If form.ShowDialog(Me) = DialogResult.OK Then
                userControlRuleParametersData.Init(form.ParameterSet, InsertElementsControler, Nothing, True, True)
            End If
        End Using
    End Sub
End Class
