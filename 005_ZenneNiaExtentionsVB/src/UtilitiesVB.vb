' Shows localized or literal text in modal message boxes captioned with the component display
' name, fills filter field captions from localization codes, and shows or hides a progress
' indicator. Each message method first hides the progress form and then resolves its text through
' Localization, so any open progress form is closed before a dialog appears. Failures in the
' message methods are written to debug output and swallowed. ShowProgress discards its failures
' without logging.
Imports Tallenex.Mui
Imports Tallenex.Gui.Forms
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports TelveTor.MepUtils
Imports TelveTor.Utilities
Imports Autodesk.Revit.DB
Imports System.Text
Imports System.Windows.Forms
Imports ZenneNia.Extentions.Common.Controls.DataSerializations
Imports Field = ZenneNia.Extentions.Common.Controls.DataSerializations.Field
Imports ElementFilter = ZenneNia.Extentions.Common.Controls.DataSerializations.ElementFilter

Public Class UtilitiesVB
#Region "Localization"
    ''' <summary>
    ''' Show message
    ''' </summary>
    Public Shared Sub ShowMessage(ByVal messageCode As String)
        ' Any exception from hiding progress, looking up text or showing the box is logged and
        ' swallowed, so callers never see it.
        Try
            Gui.Forms.Progress.Hide()
            Dim message As String = Localization.GetString(messageCode)
            MessageBox.Show(message,
                                               Common.ConfigAppDomain.GetComponentDisplayName(),
                                               MessageBoxButtons.OK,
                                               MessageBoxIcon.Exclamation)
        Catch ex As Exception
            TelveTor.DebugUtilities.DebugUtils.WriteLine(" ShowMessage(string messageCode)  ", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Localized Message. Format string
    ''' </summary>
    Public Shared Sub ShowMessage(ByVal messageCode As String, ByVal args As String())
        Try
            Gui.Forms.Progress.Hide()
            ' The args array goes to the localization lookup along with the code, which builds the
            ' message from both.
            Dim message As String = Localization.GetString(messageCode, args)
            MessageBox.Show(message,
                                                  Common.ConfigAppDomain.GetComponentDisplayName(),
                                                  MessageBoxButtons.OK,
                                                  MessageBoxIcon.Exclamation)
        Catch ex As Exception
            TelveTor.DebugUtilities.DebugUtils.WriteLine(" ShowMessage(string messageCode, string[] args)  ", ex)
        End Try
    End Sub

    Public Shared Function ShowMessageYesNo(messageCode As String, args As String()) As DialogResult

        ' The result is Yes or No only when the box actually opens.
        Try
            Gui.Forms.Progress.Hide()
            Dim message As String = Localization.GetString(messageCode, args)
            Return MessageBox.Show(message,
                                                  Common.ConfigAppDomain.GetComponentDisplayName(),
                                                  MessageBoxButtons.YesNo,
                                                  MessageBoxIcon.Exclamation)
        Catch ex As Exception
            TelveTor.DebugUtilities.DebugUtils.WriteLine(" ShowMessage(string messageCode, string[] args)  ", ex)
        End Try
        ' Reached only after an exception, so a failure counts as a No answer.
        Return DialogResult.No
    End Function
    ''' <summary>
    ''' Show not localized string
    ''' </summary>
    Public Shared Sub ShowText(ByVal text As String)
        ' The text is shown as given, with no localization lookup.
        Try
            Gui.Forms.Progress.Hide()
            MessageBox.Show(text,
                                               Common.ConfigAppDomain.GetComponentDisplayName(),
                                               MessageBoxButtons.OK,
                                               MessageBoxIcon.Exclamation)
        Catch ex As Exception
            TelveTor.DebugUtilities.DebugUtils.WriteLine(" ShowText(string text)  ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' SetCaptions localized
    ''' </summary>
    Public Shared Sub SetCaptions(ByRef filter As Common.Controls.DataSerializations.ElementFilter)
        ' Each field's caption is replaced by the localized string for its mlCode. An empty Fields
        ' collection leaves the filter unchanged.
        For Each field As Field In filter.Fields
            field.Caption = Localization.GetString(field.mlCode)
        Next
    End Sub

    Public Shared Sub ShowProgress(code As String)
        ' Any exception from the lookup or from showing progress is discarded without logging.
        Try
            Dim reportText As String = Localization.GetString(code)
            Extentions.Utilities.ProgressUtilities.Show(reportText)
        Catch ex As Exception

        End Try

    End Sub

    Public Shared Sub HideProgress()
        ' Unlike the other methods, this has no exception handling, so failures reach the caller.
        Gui.Forms.Progress.Hide()
    End Sub

#End Region
End Class
