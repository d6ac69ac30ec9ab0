' Stand-in for Revit's dynamic model update (Revit API, not available here): IUpdater, UpdaterId,
' UpdaterRegistry with its element triggers, UpdaterData and ChangeType. When a transaction commits,
' each registered updater whose triggers match an added, changed or deleted element runs once with
' the ids its triggers matched.
Imports System.IO
Imports System.Xml.Serialization
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Public Enum ChangePriority
        FreeStandingComponents = 9
    End Enum

    Public Interface IUpdater
        Sub Execute(data As UpdaterData)
        Function GetAdditionalInformation() As String
        Function GetChangePriority() As ChangePriority
        Function GetUpdaterId() As UpdaterId
        Function GetUpdaterName() As String
    End Interface

    Public Class UpdaterId
        Private ReadOnly _guid As Guid

        ''' <summary>
        ''' The add-in id is dropped in this stub, so updaters are told apart only by their GUID.
        ''' Revit keeps the add-in id, which GetAddInId returns.
        ''' </summary>
        Public Sub New(addInId As AddInId, guid As Guid)
            _guid = guid
        End Sub

        Public Function GetGUID() As Guid
            Return _guid
        End Function
    End Class

    ''' <summary>What kind of change fires a trigger: an element added, deleted or changed.</summary>
    Public Class ChangeType
        Friend ReadOnly Kind As Integer

        Friend Sub New(kind As Integer)
            Me.Kind = kind
        End Sub
    End Class

    Partial Public Class Element
        Public Shared Function GetChangeTypeAny() As ChangeType
            Return New ChangeType(0)
        End Function

        Public Shared Function GetChangeTypeElementAddition() As ChangeType
            Return New ChangeType(1)
        End Function

        Public Shared Function GetChangeTypeElementDeletion() As ChangeType
            Return New ChangeType(2)
        End Function
    End Class

    Public Class UpdaterData
        Private ReadOnly _document As Document
        Private ReadOnly _ids As List(Of ElementId)()

        Friend Sub New(document As Document, ids As List(Of ElementId)())
            _document = document
            _ids = ids
        End Sub

        Public Function GetDocument() As Document
            Return _document
        End Function

        Public Function GetModifiedElementIds() As ICollection(Of ElementId)
            Return _ids(0)
        End Function

        Public Function GetAddedElementIds() As ICollection(Of ElementId)
            Return _ids(1)
        End Function

        Public Function GetDeletedElementIds() As ICollection(Of ElementId)
            Return _ids(2)
        End Function
    End Class

    Public NotInheritable Class UpdaterRegistry
        Private Sub New()
        End Sub

        Private Class Registration
            Public Updater As IUpdater
            Public ReadOnly Triggers As New List(Of KeyValuePair(Of ElementFilter, ChangeType))
        End Class

        Private Shared ReadOnly _registered As New Dictionary(Of Guid, Registration)

        Public Shared Sub RegisterUpdater(updater As IUpdater)
            Dim id = updater.GetUpdaterId().GetGUID()
            If _registered.ContainsKey(id) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The updater is already registered.")
            _registered(id) = New Registration With {.Updater = updater}
        End Sub

        Public Shared Function IsUpdaterRegistered(id As UpdaterId) As Boolean
            Return _registered.ContainsKey(id.GetGUID())
        End Function

        Public Shared Sub UnregisterUpdater(id As UpdaterId)
            If Not _registered.Remove(id.GetGUID()) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The updater is not registered.")
        End Sub

        Public Shared Sub AddTrigger(id As UpdaterId, filter As ElementFilter, change As ChangeType)
            Dim registration As Registration = Nothing
            If Not _registered.TryGetValue(id.GetGUID(), registration) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The updater is not registered.")
            ' No argument is checked here, so a null filter is stored and fails only when a commit
            ' runs the updaters. Revit throws ArgumentNullException for a null filter or change
            ' type.
            registration.Triggers.Add(New KeyValuePair(Of ElementFilter, ChangeType)(filter, change))
        End Sub

        Friend Shared ReadOnly Property HasUpdaters As Boolean
            Get
                Return _registered.Count > 0
            End Get
        End Property

        ''' <summary>Runs the updaters for the elements changed (0), added (1) and deleted (2).</summary>
        Friend Shared Sub Run(document As Document, changes As List(Of Element)())
            ' Updaters run here in the dictionary's order, and GetChangePriority is never read.
            ' Revit orders updaters by their change priority.
            For Each registration In New List(Of Registration)(_registered.Values)
                Dim ids(2) As List(Of ElementId)
                Dim any = False
                For kind = 0 To 2
                    Dim k = kind
                    ids(kind) = changes(kind).Where(Function(e) registration.Triggers.Any(Function(t) t.Value.Kind = k AndAlso t.Key.PassesFilter(e))).Select(Function(e) e.Id).ToList()
                    any = any OrElse ids(kind).Count > 0
                Next
                If any Then registration.Updater.Execute(New UpdaterData(document, ids))
            Next
        End Sub
    End Class

    Partial Public Class Document
        Private Shared ReadOnly RecordSerializer As New XmlSerializer(GetType(ElementRecord))

        ''' <summary>Compares the model with the snapshot the open transaction started from and runs the updaters on the difference.</summary>
        Friend Sub RunUpdaters()
            If _snapshots.Count = 0 OrElse Not UpdaterRegistry.HasUpdaters Then Return
            Dim before = _snapshots.Peek().Elements.ToDictionary(Function(r) r.Id)
            Dim changes() = {New List(Of Element), New List(Of Element), New List(Of Element)}
            For Each element In New List(Of Element)(Elements.Values)
                Dim old As ElementRecord = Nothing
                If Not before.TryGetValue(element.Record.Id, old) Then
                    changes(1).Add(element)
                ElseIf ToText(old) <> ToText(element.Record) Then
                    changes(0).Add(element)
                End If
            Next
            For Each record In before.Values
                If Elements.ContainsKey(record.Id) Then Continue For
                Dim deleted = DirectCast(Activator.CreateInstance(ElementClass(record.Class), True), Element)
                deleted.Attach(Me, record)
                changes(2).Add(deleted)
            Next
            UpdaterRegistry.Run(Me, changes)
        End Sub

        Private Shared Function ToText(record As ElementRecord) As String
            Using writer As New StringWriter()
                RecordSerializer.Serialize(writer, record)
                Return writer.ToString()
            End Using
        End Function
    End Class

End Namespace
