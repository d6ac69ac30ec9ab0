' Provides a modal dialog around ElementFilterControl1 for choosing and ordering filter levels.
' One constructor fills it from a selected list, with optional hidden and fixed categories. The
' other fills it from a field list plus the current filter. Both restore saved form data and wire
' F1 to the help display. The control's OK and Cancel events set DialogResult, and the caller
' reads FilterData once the dialog has closed.
Imports System.Collections.Generic
Imports ZenneNia.Extentions.Utilities

Friend Class FormConfgirueFilter
    Implements F1Help
    Public Sub New(ByVal filter As List(Of String), _
                   Optional ByVal hiddenCategories As IEnumerable(Of String) = Nothing, _
                   Optional ByVal fixedCategories As IEnumerable(Of String) = Nothing)
        InitializeComponent()
        'загружаем позиции окна
        FormSettingsManager.LoadFormData(Me)
        ' заполняем элементы управления
        
        ElementFilterControl1.SetSelectedLevels(filter)
        ElementFilterControl1.HideLevels(hiddenCategories)
        If fixedCategories IsNot Nothing Then
            ' The cast succeeds only if the passed sequence really implements IList(Of String),
            ' such as a List or array; any other enumerable throws here.
            ElementFilterControl1.FixCategories(CType(fixedCategories, IList(Of String)))
        End If
        ' The form cannot shrink below the size the embedded control needs.
        Me.MinimumSize = ElementFilterControl1.MinimumSize
        ' добавляем обработчик событий
        ' для отображения подсказки по нажатию клавиши F1
        AddHandler Me.HelpRequested, AddressOf OpenHelp
        'Локализуем форму
        Me.Text = Mui.Localization.GetString("buttonConfigureGrouping")
        ElementFilterControl1.buttonCancel.Text = Mui.Localization.GetString("buttonCancel")
        ElementFilterControl1.buttonOK.Text = Mui.Localization.GetString("buttonOK")
        ElementFilterControl1.btMoveDown.Text = Mui.Localization.GetString("buttonMoveDown")
        ElementFilterControl1.btMoveUp.Text = Mui.Localization.GetString("buttonMoveUp")
    End Sub
    ''' <summary>
    ''' This overload neither localizes button texts nor sets MinimumSize, so the control keeps its
    ''' designer values.
    ''' </summary>
    Public Sub New(ByVal fieldList As List(Of String), ByVal filter As List(Of String))
        InitializeComponent()
        'загружаем позиции окна
        FormSettingsManager.LoadFormData(Me)
        ' заполняем элементы управления
        ElementFilterControl1.SetSelectedLevels(fieldList, filter)
        ' добавляем обработчик событий
        ' для отображения подсказки по нажатию клавиши F1
        AddHandler Me.HelpRequested, AddressOf OpenHelp

    End Sub

    Public ReadOnly Property FilterData() As List(Of String)
        Get
            Return ElementFilterControl1.SelectedFilter
        End Get
    End Property
    Private Sub ElementFilterControl1_OkClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElementFilterControl1.OkClicked
        ' Setting DialogResult on a form shown with ShowDialog closes it and returns this value to
        ' the caller.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

    End Sub

    Private Sub ElementFilterControl1_CancelClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElementFilterControl1.CancelClicked
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub FormConfgirueFilter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Load fires after the constructor, so placement at the mouse is applied after the saved
        ' form data has been loaded.
        Common.Controls.MyGUI.SetFormLocationByMouse(Me)
    End Sub

    Public Sub OpenHelp(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Implements F1Help.OpenHelp
        Common.ConfigAppDomain.ShowHelp()

    End Sub
End Class
