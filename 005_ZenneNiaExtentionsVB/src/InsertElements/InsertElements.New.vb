Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace InsertElements
Partial Public Class InsertElements
    ''' <summary>
    ''' The library location holds the rules files the insert control reads; the transaction group
    ''' name captions the forms. Each instance registers its modeless updater under its own id.
    ''' Every element is listed until a caller sets AllowElementFilter.
    ''' </summary>
    Public Sub New(ByVal uiApp As UIApplication, ByVal transactionGroupName As String, ByVal libraryLocation As String)
        _uiApp = uiApp
        _transactionGroupName = transactionGroupName
        _libraryLocation = libraryLocation
        selectedComponentsIdList = New Dictionary(Of Integer, Integer)
        updaterIDGuid = Guid.NewGuid()
        AllowElementFilter = New Predicate(Of Element)(Function(element) True)
    End Sub
End Class
End Namespace
