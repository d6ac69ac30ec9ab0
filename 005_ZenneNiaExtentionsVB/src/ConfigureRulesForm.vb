' Hosts the rules configuration control in a Windows form for a Revit session. The parameterised
' constructor hands the UI application and the core library folder to the control, and the buttons
' route loading and saving through the control's Init and SaveData methods. The _ask4Save flag is
' shared state: while it is True, closing the form prompts to save, and the load-from-file path
' clears it to close without the prompt. Pressing F1 opens help through OpenHelp.
Imports Autodesk.Revit.UI
Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Common.Controls
Imports System.IO

Public Class ConfigureRulesForm
    Implements Extentions.Utilities.F1Help


    Private _uiApp As UIApplication
    ''' <summary>
    ''' Stays True for the life of the form unless a loaded file leaves the control without a
    ''' configuration.
    ''' </summary>
    Private _ask4Save As Boolean = True
    Private CoreLIBRARY_LOCATION As String

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' In designer mode this skips localization and the help handler, so only the designer
        ' controls are built.
        If DesignMode Then Exit Sub
        'set Multilanguage
        Tallenex.Mui.Localization.SetControlsText(Me)

        AddHandler Me.HelpRequested, AddressOf OpenHelp

    End Sub


    ''' <summary>
    ''' Other constructors chain here; capture becomes the window title.
    ''' </summary>
    Public Sub New(ByVal uiApp As UIApplication, ByVal capture As String, ByVal CoreLIBRARY_LOCATION As String)
        Me.New()

        _uiApp = uiApp
        Me.CoreLIBRARY_LOCATION = CoreLIBRARY_LOCATION

        ucConfigureRules.Init(_uiApp, Me.CoreLIBRARY_LOCATION, Nothing)

        Me.Text = capture
    End Sub

    Private Sub ConfigureRulesForm_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If _ask4Save Then

        End If
    End Sub

    Private Sub ConfigureRulesForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        buttonClose.Focus()

        ' Cancel sets e.Cancel and keeps the form open, Yes saves first and then closes, and No
        ' closes without saving.
        If _ask4Save Then
            Dim response As MsgBoxResult = MsgBox("Save Changes ?", MsgBoxStyle.YesNoCancel, Me.Text)
            If response = MsgBoxResult.Cancel Then
                e.Cancel = True
                Exit Sub
            End If
            If response = MsgBoxResult.Yes Then
                ucConfigureRules.SaveData()
            End If
        End If

    End Sub

    Private Sub ConfigureRulesForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        MyGUI.SetFormLocationByMouse(Me)
        'first LANG in menu
        SetMultilanguage()

        ucConfigureRules.InitFormData()
    End Sub

    Private Sub SetMultilanguage()

    End Sub


    Private Sub btCancel_Click(sender As System.Object, e As System.EventArgs) Handles buttonClose.Click
        Me.Close()
    End Sub

    Private Sub btSave_Click(sender As System.Object, e As System.EventArgs) Handles buttonSave.Click

        ucConfigureRules.SaveData()
    End Sub

    Private Sub btLoadDefault_Click(sender As System.Object, e As System.EventArgs) Handles buttonLoadDefault.Click
        ' The default file must sit in the core library folder; if it is missing, the click does
        ' nothing.
        Dim fileXmlDefault As String = Path.Combine(CoreLIBRARY_LOCATION, "RulesConfiguration.xml")

        If Not File.Exists(fileXmlDefault) Then Exit Sub


        Dim fileXML As String = Extentions.Utilities.ApplicationData.GetFileName("_RulesConfiguration.xml", True)

        ' Overwrites the per-user copy with the default, then reinitialises the control so it
        ' shows the restored rules.
        File.Copy(fileXmlDefault, fileXML, True)

        ucConfigureRules.Init(_uiApp, CoreLIBRARY_LOCATION, Nothing)

    End Sub

    Private Sub btLoadFile_Click(sender As System.Object, e As System.EventArgs) Handles buttonLoadFromFile.Click

        openFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

        Dim DialogResult1 As DialogResult = openFileDialog.ShowDialog

        If DialogResult1 <> Windows.Forms.DialogResult.OK Then Exit Sub

        ' Here Init receives the chosen file path instead of the library folder.
        ucConfigureRules.Init(_uiApp, openFileDialog.FileName, Nothing)

        ' If the file yields no configuration, the form closes and skips the save prompt.
        If ucConfigureRules.RulesConfiguration Is Nothing Then
            _ask4Save = False
            Me.Close()
        End If

    End Sub

    Private Sub btSaveFile_Click(sender As System.Object, e As System.EventArgs) Handles buttonSaveFile.Click

        saveFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

        Dim DialogResult1 As DialogResult = saveFileDialog.ShowDialog

        If DialogResult1 <> Windows.Forms.DialogResult.OK Then Exit Sub

        ucConfigureRules.SaveData(saveFileDialog.FileName)

    End Sub


    Public Sub OpenHelp(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Implements Extentions.Utilities.F1Help.OpenHelp
        ConfigAppDomain.ShowHelp()
    End Sub

End Class
