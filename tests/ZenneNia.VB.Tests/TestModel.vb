Imports System.IO
Imports System.Windows.Forms
Imports System.Reflection
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports RevitStandIn
Imports ZenneNia.Extentions.Utilities

' Mono's Windows Forms serves one thread's dialogs at a time reliably: no test runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens the host stand-in's sample models the way the host does, and answers their dialogs.</summary>
Friend Module TestModel
    Public Function Sample(name As String) As String
        Dim root = GetType(TestModel).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().Single(Function(a) a.Key = "RepoRoot").Value
        Return Path.Combine(root, "stubs", "RevitHost", "samples", name)
    End Function

    Public Function Open(sampleName As String, ParamArray selected As Integer()) As UIApplication
        Dim application = Session.CreateApplication()
        Dim document = application.OpenAndActivateDocument(Sample(sampleName))
        document.Selection.SetElementIds(selected.Select(Function(id) New ElementId(id)).ToList())
        Return application
    End Function

    Public Function Run(command As IExternalCommand, application As UIApplication) As Result
        Dim message As String = ""
        Return command.Execute(Session.CreateCommandData(application), message, New ElementSet())
    End Function

    ''' <summary>Answers the next modal dialog of the form class named (the add-in's forms are Friend); the dialog is closed even when the answer fails.</summary>
    Public Sub Answer(formClass As String, answerForm As Action(Of Form))
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = formClass)
                If form Is Nothing Then Return
                timer.Stop()
                timer.Dispose()
                Try
                    answerForm(form)
                Catch ex As Exception
                    failure = ex
                Finally
                    If form.Visible Then form.Close()
                End Try
            End Sub
        timer.Start()
    End Sub

    Private failure As Exception

    ''' <summary>Throws what an answer met, so a failed check inside a dialog fails the test.</summary>
    Public Sub CheckAnswers()
        Dim met = failure
        failure = Nothing
        If met IsNot Nothing Then Throw New Exception("The dialog's answer failed", met)
    End Sub

    ''' <summary>A control of a form by its name.</summary>
    Public Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function
End Module

''' <summary>A test class whose settings go to a folder of its own, removed after each test.</summary>
Public MustInherit Class TempSettingsFolderTests
    Implements IDisposable

    Protected ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "vb-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedFolder As String = ApplicationData.Folder

    Protected Sub New()
        ApplicationData.Folder = folder
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ApplicationData.Folder = savedFolder
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub
End Class
