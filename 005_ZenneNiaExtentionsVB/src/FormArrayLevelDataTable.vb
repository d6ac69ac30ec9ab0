' A dialog that shows category, element-group and element counts for a legend block, lets the user
' choose which view its legend components show, and closes with an ExitCode string naming the
' action the user picked. The constructor fills the labels and the view combo box, then preselects
' the view read from the block's family elements. Load enables buttons according to which parts of
' the block already have selections, then sets _loaded. A combo change after load writes the
' chosen view into each legend component inside a sub-transaction. Each closing button clears
' _loaded before closing.
#Region "Imports"

Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Parameter = Autodesk.Revit.DB.Parameter
Imports Tallenex.Mui
Imports ZenneNia.Extentions
Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.VB.PelreLiaSerialization

#End Region ' Imports

Partial Friend Class FormArrayLevelDataTable
    Implements Utilities.F1Help
    ''' <summary>
    ''' Stays empty until a button sets it to "Horizontal", "Vertical", "HorizontalGrouping",
    ''' "AdjustView", "Cancel" or "OK", so closing the form any other way leaves it empty for the
    ''' caller to read.
    ''' </summary>
    Public ExitCode As String = ""

    Dim _legendBlock As jalleTiaLegendBlock

    ''' <summary>
    ''' Gates the combo handler: it stays False through construction, so preselecting a view there
    ''' writes no parameters, and it becomes True only after SetControls has run in Load.
    ''' </summary>
    Dim _loaded As Boolean = False
    Dim _core As AnalyzeQuantities

#Region "Form Constructors"

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        If Not Me.DesignMode Then
            Localization.SetControlsText(Me)
            ' Pressing F1 on the form routes to OpenHelp.
            AddHandler Me.HelpRequested, AddressOf OpenHelp
        End If
    End Sub

    Public Sub New(ByVal oCore As AnalyzeQuantities, ByVal caption As String, ByRef oLegendBlock As jalleTiaLegendBlock, ByVal categorieCount As Integer, ByVal ElementGroupCount As Integer, ByVal ElementCount As Integer)
        ' This call is required by the Windows Form Designer.
        Me.New()

        ' Add any initialization after the InitializeComponent() call.
        FormSettingsManager.LoadFormData(Me)

        MyBase.Text = caption

        _legendBlock = oLegendBlock

        _core = oCore

        labelCategoryCountV.Text = categorieCount.ToString
        labelElementTypesCountV.Text = ElementGroupCount.ToString
        labelElementCountV.Text = ElementCount.ToString

        comboBoxLegenComponentViews.DataSource = LegendUtilities.GetLegenComponentViews()
        comboBoxLegenComponentViews.ValueMember = "Value"
        comboBoxLegenComponentViews.DisplayMember = "Name"

        ' Both are passed to the call below; viewId then holds whatever value that call leaves,
        ' and that value is used to preselect the combo box, while categoryId is not read again
        ' here.
        Dim categoryId As Integer = -1
        Dim viewId As Integer = -8

        LegendUtilities.GetLegendComponentCategoryData(_core._uiApp.ActiveUIDocument.Document, _
                                                      _legendBlock.Family.GetElementSet(_core._uiApp.ActiveUIDocument.Document, True), _
                                                      categoryId, viewId)

        ' If the view id matches no item or cannot be assigned, the exception is swallowed and the
        ' combo box keeps its default selection.
        Try
            comboBoxLegenComponentViews.SelectedValue = viewId

        Catch ex As Exception

        End Try

    End Sub

#End Region ' Form Constructors

    Private Sub btHorizontal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonFamilyRight.Click
        _loaded = False

        ExitCode = "Horizontal"
        Me.Close()
    End Sub

    Private Sub btVertical_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonQuantityDown.Click
        _loaded = False

        ExitCode = "Vertical"
        Me.Close()
    End Sub

    Private Sub btHorizontalGrouping_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonGroupingLeft.Click
        _loaded = False

        ExitCode = "HorizontalGrouping"
        Me.Close()
    End Sub

    Private Sub fArrayLevelDataTable_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetControls()
        _loaded = True
    End Sub

    Private Sub btAdjustView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonAdjustView.Click
        _loaded = False

        ExitCode = "AdjustView"
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonCancel.Click
        _loaded = False

        ExitCode = "Cancel"
        Me.Close()
    End Sub

    Private Sub btOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOK.Click
        _loaded = False

        ExitCode = "OK"
        Me.Close()
    End Sub

    Private Sub cbLegenComponentViews_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comboBoxLegenComponentViews.SelectedIndexChanged
        If _loaded = False Then Return

        Dim elementSet As ElementSet = New ElementSet
        ' The element set is chosen by whether the family has arrayed items; the True form of the
        ' call is the same one the constructor uses.
        If _legendBlock.Family.Arrayed.Count > 0 Then
            elementSet = _legendBlock.Family.GetElementSet(_core._uiApp.ActiveUIDocument.Document, False)
        Else
            elementSet = _legendBlock.Family.GetElementSet(_core._uiApp.ActiveUIDocument.Document, True)
        End If

        ' A Revit SubTransaction only starts inside an open transaction; if Start does not return
        ' Started, nothing is written and the view is not refreshed.
        Dim t As SubTransaction = New SubTransaction(_core._uiApp.ActiveUIDocument.Document)
        If t.Start() = TransactionStatus.Started Then
            Try

                Dim elementIterator As System.Collections.IEnumerator = elementSet.GetEnumerator()
                Do While elementIterator.MoveNext
                    If TypeOf elementIterator.Current Is Element Then
                        Dim param As Parameter
                        Dim elem As Element
                        elem = CType(elementIterator.Current, Element)

                        param = elem.Parameter(BuiltInParameter.LEGEND_COMPONENT)
                        If param IsNot Nothing Then
                            ' The view parameter is set only when the legend component id resolves
                            ' to an element in the document.
                            Dim component As Element = TelveTor.ElementUtils.CollectorUtils.GetElement(_core._uiApp.ActiveUIDocument.Document, param.AsElementId)
                            If component IsNot Nothing Then
                                Dim viewParam As Parameter = elem.Parameter(BuiltInParameter.LEGEND_COMPONENT_VIEW)
                                If viewParam IsNot Nothing Then
                                    TelveTor.ElementUtils.ParameterUtils.SetParameterValue(viewParam, comboBoxLegenComponentViews.SelectedValue)
                                End If
                            End If
                        End If

                    End If
                Loop

                t.Commit()
            Catch
                ' Any failure undoes the partial parameter writes before the exception propagates
                ' to the caller.
                t.RollBack()
                Throw
            End Try

            ' The refresh runs only when the sub-transaction started, after either a commit or a
            ' rethrown rollback leaves the method.
            _core._uiApp.ActiveUIDocument.RefreshActiveView()
        End If

    End Sub

    ''' <summary>
    ''' Each button is disabled once its part of the block has a selection. Example: grouping 2 and
    ''' family 1 with quantity 0 enables buttonQuantityDown, but quantity 3, or grouping 0, disables
    ''' it. The view combo is enabled only when the family has a selection.
    ''' </summary>
    Private Sub SetControls()
        If _legendBlock.Grouping.Selected.Count > 0 Then
            buttonGroupingLeft.Enabled = False
        Else
            buttonGroupingLeft.Enabled = True
        End If

        If _legendBlock.Family.Selected.Count > 0 Then
            buttonFamilyRight.Enabled = False
            comboBoxLegenComponentViews.Enabled = True
        Else
            buttonFamilyRight.Enabled = True
            comboBoxLegenComponentViews.Enabled = False
        End If

        If _legendBlock.Grouping.Selected.Count = 0 OrElse _legendBlock.Family.Selected.Count = 0 Then
            buttonQuantityDown.Enabled = False
        Else
            buttonQuantityDown.Enabled = True
        End If

        If _legendBlock.Quantity.Selected.Count > 0 Then
            buttonQuantityDown.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Pressing F1 shows the application's help through ConfigAppDomain, whatever control raised
    ''' the request.
    ''' </summary>
    Public Sub OpenHelp(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Implements Utilities.F1Help.OpenHelp
        ConfigAppDomain.ShowHelp()
    End Sub

End Class
