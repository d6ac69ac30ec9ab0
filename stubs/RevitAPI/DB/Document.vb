' Stand-in for Autodesk.Revit.DB.Document (Revit API, not available here): an in-memory model read
' from and written to the stand-in's XML model file.
Imports System.Globalization
Imports System.IO
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class Document

        Friend ReadOnly Elements As New Dictionary(Of Integer, Element)
        Private ReadOnly _snapshots As New Stack(Of ModelRecord)
        Private _application As ApplicationServices.Application
        Private _title As String
        Private _pathName As String
        Private _isFamilyDocument As Boolean
        Private _settings As Settings
        Private ReadOnly _displayUnitSystem As DisplayUnit
        Private ReadOnly _units As List(Of UnitRecord)
        Private _activeViewId As Integer
        Private _familyRecord As ElementRecord
        Friend OpenTransactions As Integer

        Private Shared _elementClasses As Dictionary(Of String, Type)

        Friend Sub New(application As ApplicationServices.Application, model As ModelRecord, pathName As String)
            _application = application
            _pathName = If(pathName, "")
            _title = If(model.Title, Path.GetFileNameWithoutExtension(_pathName))
            _isFamilyDocument = model.IsFamilyDocument
            _displayUnitSystem = model.DisplayUnitSystem
            _units = model.Units
            _activeViewId = model.ActiveViewId
            _settings = New Settings(Me)
            For Each record In model.Elements
                AddElement(record)
            Next
        End Sub

        Public ReadOnly Property Application As ApplicationServices.Application
            Get
                Return _application
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return _title
            End Get
        End Property

        Public ReadOnly Property PathName As String
            Get
                Return _pathName
            End Get
        End Property

        Public ReadOnly Property IsFamilyDocument As Boolean
            Get
                Return _isFamilyDocument
            End Get
        End Property

        Public ReadOnly Property IsModifiable As Boolean
            Get
                Return OpenTransactions > 0
            End Get
        End Property

        Public ReadOnly Property Settings As Settings
            Get
                Return _settings
            End Get
        End Property

        Public ReadOnly Property DisplayUnitSystem As DisplayUnit
            Get
                Return _displayUnitSystem
            End Get
        End Property

        Public Function GetUnits() As Units
            Return New Units(_displayUnitSystem, _units)
        End Function

        ''' <summary>The view the model file names as active, else the first view.</summary>
        Public ReadOnly Property ActiveView As View
            Get
                Dim view = TryCast(GetElement(New ElementId(_activeViewId)), View)
                If view IsNot Nothing Then Return view
                For Each e In Elements.Values
                    view = TryCast(e, View)
                    If view IsNot Nothing Then Return view
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property ProjectInformation As ProjectInfo
            Get
                For Each e In Elements.Values
                    If TypeOf e Is ProjectInfo Then Return DirectCast(e, ProjectInfo)
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>Opens the family's own document: its parameters are the family record's family parameters.</summary>
        Public Function EditFamily(loadedFamily As Family) As Document
            If _isFamilyDocument Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("This document is a family document.")
            If loadedFamily Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("loadedFamily")
            Dim familyDocument As New Document(_application, New ModelRecord With {.Title = loadedFamily.Name, .IsFamilyDocument = True}, "")
            familyDocument._familyRecord = loadedFamily.Record
            Return familyDocument
        End Function

        Public ReadOnly Property FamilyManager As FamilyManager
            Get
                If _familyRecord Is Nothing Then Return Nothing
                Return New FamilyManager(_familyRecord)
            End Get
        End Property

        Public Function GetElement(id As ElementId) As Element
            If id Is Nothing Then Return Nothing
            Dim found As Element = Nothing
            Elements.TryGetValue(id.IntegerValue, found)
            Return found
        End Function

        Public Function GetElement(uniqueId As String) As Element
            For Each e In Elements.Values
                If e.UniqueId = uniqueId Then Return e
            Next
            Return Nothing
        End Function

        ''' <summary>Deletes the element and every element that depends on it (hosted instances, instances of a type, types of a family).</summary>
        Public Function Delete(elementId As ElementId) As ICollection(Of ElementId)
            ' Dependents are followed here only through host, type and FamilyId links, whereas
            ' Revit also removes other dependents of a deleted element, such as its tags and
            ' dimensions.
            AssertModifiable()
            If Not Elements.ContainsKey(elementId.IntegerValue) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The element does not exist in the document.")
            End If
            Dim deleted As New List(Of ElementId)
            Dim pending As New Queue(Of Integer)
            pending.Enqueue(elementId.IntegerValue)
            While pending.Count > 0
                Dim id = pending.Dequeue()
                If Not Elements.ContainsKey(id) Then Continue While
                Elements.Remove(id)
                deleted.Add(New ElementId(id))
                Dim idText = id.ToString(CultureInfo.InvariantCulture)
                For Each e In Elements.Values
                    If e.Record.HostId = id OrElse e.Record.TypeId = id OrElse e.GetProperty("FamilyId") = idText Then
                        pending.Enqueue(e.Record.Id)
                    End If
                Next
            End While
            Return deleted
        End Function

        ''' <summary>
        ''' Empty in this stub, so nothing is recomputed, whereas Revit regenerates the model here.
        ''' </summary>
        Public Sub Regenerate()
        End Sub

        Public Sub Save()
            If _pathName = "" Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The document has never been saved.")
            ToRecord().Save(_pathName)
        End Sub

        Public Sub SaveAs(filepath As String)
            ToRecord().Save(filepath)
            _pathName = filepath
            _title = Path.GetFileNameWithoutExtension(filepath)
        End Sub

        Public Function Close(saveModified As Boolean) As Boolean
            ' Here the method always returns True and leaves this object usable, with nothing
            ' taken out of the application. In Revit a closed document can no longer be used.
            If saveModified AndAlso _pathName <> "" Then Save()
            Return True
        End Function

        ' ---- model plumbing of the stand-in ----

        Friend Function ToRecord() As ModelRecord
            Dim model As New ModelRecord With {.Title = _title, .IsFamilyDocument = _isFamilyDocument,
                .DisplayUnitSystem = _displayUnitSystem, .ActiveViewId = _activeViewId, .Units = _units}
            For Each e In Elements.Values
                model.Elements.Add(e.Record)
            Next
            model.Elements.Sort(Function(a, b) a.Id.CompareTo(b.Id))
            Return model
        End Function

        Friend Sub AssertModifiable()
            If Not IsModifiable Then
                Throw New Autodesk.Revit.Exceptions.ModificationOutsideTransactionException("Attempt to modify the model outside of transaction.")
            End If
        End Sub

        Friend Function NextElementId() As Integer
            Dim highest = 100000
            For Each id In Elements.Keys
                If id > highest Then highest = id
            Next
            Return highest + 1
        End Function

        ''' <summary>Adds a new element of the given stand-in class (its record gets a fresh id).</summary>
        Friend Function CreateElement(className As String, category As BuiltInCategory, name As String) As Element
            AssertModifiable()
            Dim record As New ElementRecord With {.Id = NextElementId(), .Class = className, .Category = category, .Name = If(name, "")}
            Return AddElement(record)
        End Function

        Friend Function AddElement(record As ElementRecord) As Element
            Dim element = DirectCast(Activator.CreateInstance(ElementClass(record.Class), True), Element)
            element.Attach(Me, record)
            Elements(record.Id) = element
            Return element
        End Function

        Private Shared Function ElementClass(name As String) As Type
            If _elementClasses Is Nothing Then
                Dim classes As New Dictionary(Of String, Type)
                For Each t In GetType(Element).Assembly.GetTypes()
                    If GetType(Element).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then classes(t.Name) = t
                Next
                _elementClasses = classes
            End If
            Dim found As Type = Nothing
            If Not _elementClasses.TryGetValue(name, found) Then
                Throw New InvalidDataException("Unknown element class in the model file: " & name)
            End If
            Return found
        End Function

        Friend Sub PushSnapshot()
            _snapshots.Push(ToRecord().Clone())
        End Sub

        Friend Sub DropSnapshot()
            _snapshots.Pop()
        End Sub

        ''' <summary>Puts the model back to the last snapshot; elements keep their identity.</summary>
        Friend Sub RestoreSnapshot()
            Dim snapshot = _snapshots.Pop()
            Dim kept As New HashSet(Of Integer)
            For Each record In snapshot.Elements
                kept.Add(record.Id)
                Dim existing As Element = Nothing
                If Elements.TryGetValue(record.Id, existing) AndAlso existing.Record.Class = record.Class Then
                    existing.Attach(Me, record)
                Else
                    AddElement(record)
                End If
            Next
            For Each id In New List(Of Integer)(Elements.Keys)
                If Not kept.Contains(id) Then Elements.Remove(id)
            Next
        End Sub
    End Class

    Partial Public Class Settings
        Private ReadOnly _categories As Categories

        Friend Sub New(document As Document)
            _categories = New Categories(document)
        End Sub

        Public ReadOnly Property Categories As Categories
            Get
                Return _categories
            End Get
        End Property
    End Class

End Namespace
