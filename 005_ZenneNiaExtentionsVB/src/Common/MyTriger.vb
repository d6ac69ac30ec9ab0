Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Global.ZenneNia.Extentions.Common
    ''' <summary>
    ''' Ties a modeless form to the model it shows: registered under its id (one per add-in run), the form
    ''' is closed when a document of the application closes, so it never works on a closed model.
    ''' Unregistering drops the tie.
    ''' </summary>
    Public Class MyTriger
        Private Shared ReadOnly _registered As New Dictionary(Of Guid, MyTriger)

        Private _application As Autodesk.Revit.ApplicationServices.Application
        Private _form As System.Windows.Forms.Form

        Public Sub RegisterUpdater(ByVal uiApp As UIApplication, ByVal updaterId As Guid, ByVal form As System.Windows.Forms.Form)
            UnregisterUpdater(uiApp.Application.ActiveAddInId, updaterId)
            _application = uiApp.Application
            _form = form
            AddHandler _application.DocumentClosing, AddressOf Application_DocumentClosing
            SyncLock _registered
                _registered(updaterId) = Me
            End SyncLock
        End Sub

        Public Shared Sub UnregisterUpdater(ByVal addInId As AddInId, ByVal updaterId As Guid)
            Dim trigger As MyTriger = Nothing
            SyncLock _registered
                If Not _registered.TryGetValue(updaterId, trigger) Then Return
                _registered.Remove(updaterId)
            End SyncLock
            RemoveHandler trigger._application.DocumentClosing, AddressOf trigger.Application_DocumentClosing
        End Sub

        Private Sub Application_DocumentClosing(ByVal sender As Object, ByVal e As Events.DocumentClosingEventArgs)
            If _form IsNot Nothing AndAlso Not _form.IsDisposed Then _form.Close()
        End Sub
    End Class
End Namespace
