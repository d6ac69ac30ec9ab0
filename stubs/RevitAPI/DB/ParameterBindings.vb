' Stand-in for Revit's parameter bindings and shared parameter creation (Autodesk.Revit.DB.BindingMap,
' Binding, ElementBinding, InstanceBinding, TypeBinding, ExternalDefinitionCreationOptions,
' DefinitionGroups.Create, Definitions.Create, SharedParameterElement, Document.ParameterBindings and
' Creation.Application.NewInstanceBinding/NewTypeBinding; Revit API, not available here).
' Definitions are written to the shared parameter text file; each binding is kept in the model as a
' SharedParameterElement and adds the parameter to the elements of its categories (instances or types).
Imports System.Globalization
Imports System.IO
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Public Class ExternalDefinitionCreationOptions
        Private ReadOnly _name As String
        Private ReadOnly _type As ParameterType

        Public Sub New(name As String, type As ParameterType)
            _name = name
            _type = type
            Visible = True
        End Sub

        Public Property Visible As Boolean

        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Friend ReadOnly Property Type As ParameterType
            Get
                Return _type
            End Get
        End Property
    End Class

    Partial Public Class DefinitionFile
        ''' <summary>Links the groups and their definitions to the file they were read from.</summary>
        Friend Sub Attach(filename As String)
            Groups.File = filename
            For Each group As DefinitionGroup In Groups.Items
                group.Definitions.Group = group
                group.Definitions.File = filename
            Next
        End Sub

        Private Const GroupHeader As String = "*GROUP" & vbTab & "ID" & vbTab & "NAME"
        Private Const ParamHeader As String = "*PARAM" & vbTab & "GUID" & vbTab & "NAME" & vbTab & "DATATYPE" & vbTab & "DATACATEGORY" & vbTab & "GROUP" & vbTab & "VISIBLE"

        ''' <summary>Appends a row, writing the file's headers first when it has none.</summary>
        Friend Shared Sub AppendRow(filename As String, row As String)
            Dim lines = If(File.Exists(filename), File.ReadAllLines(filename), New String() {})
            Dim added As New List(Of String)
            If Not Array.Exists(lines, Function(l) l.StartsWith("*GROUP" & vbTab)) Then
                added.Add("# This is a Revit shared parameter file.")
                added.Add("# Do not edit manually.")
                added.Add(GroupHeader)
                added.Add(ParamHeader)
            End If
            added.Add(row)
            File.AppendAllLines(filename, added)
        End Sub

        ''' <summary>The ID the file gives the named group; 0 when it has none.</summary>
        Friend Shared Function GroupId(filename As String, name As String, ByRef highest As Integer) As Integer
            Dim found = 0
            highest = 0
            If Not File.Exists(filename) Then Return 0
            For Each line In File.ReadAllLines(filename)
                Dim fields = line.Split(ControlChars.Tab)
                If fields.Length < 3 OrElse fields(0) <> "GROUP" Then Continue For
                Dim id = Integer.Parse(fields(1), CultureInfo.InvariantCulture)
                highest = Math.Max(highest, id)
                If fields(2) = name Then found = id
            Next
            Return found
        End Function
    End Class

    Partial Public Class DefinitionGroups
        Friend File As String

        ''' <summary>Adds the group to the shared parameter file.</summary>
        Public Function Create(name As String) As DefinitionGroup
            If Item(name) IsNot Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The group already exists.")
            Dim highest As Integer
            DefinitionFile.GroupId(File, name, highest)
            DefinitionFile.AppendRow(File, String.Join(vbTab, "GROUP", (highest + 1).ToString(CultureInfo.InvariantCulture), name))
            Dim group As New DefinitionGroup(name)
            group.Definitions.Group = group
            group.Definitions.File = File
            Items.Add(group)
            Return group
        End Function
    End Class

    Partial Public Class Definitions
        Friend File As String
        Friend Group As DefinitionGroup

        ''' <summary>Adds the definition, with a new GUID, to its group in the shared parameter file.</summary>
        Public Function Create(options As ExternalDefinitionCreationOptions) As Definition
            If Item(options.Name) IsNot Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The definition already exists in the group.")
            Dim highest As Integer
            Dim groupId = DefinitionFile.GroupId(File, Group.Name, highest)
            Dim record As New ParameterRecord With {.Name = options.Name, .Guid = Guid.NewGuid().ToString(), .Type = options.Type.ToString()}
            DefinitionFile.AppendRow(File, String.Join(vbTab, "PARAM", record.Guid, record.Name, options.Type.ToString().ToUpperInvariant(), "",
                                                       groupId.ToString(CultureInfo.InvariantCulture), If(options.Visible, "1", "0")))
            Dim definition As New ExternalDefinition(record)
            Items.Add(definition)
            Return definition
        End Function
    End Class

    Public MustInherit Class Binding
    End Class

    Public MustInherit Class ElementBinding
        Inherits Binding

        Private _categories As CategorySet

        Friend Sub New(categories As CategorySet)
            _categories = categories
        End Sub

        Public Property Categories As CategorySet
            Get
                Return _categories
            End Get
            Set(value As CategorySet)
                _categories = value
            End Set
        End Property
    End Class

    Public Class InstanceBinding
        Inherits ElementBinding

        Public Sub New(categories As CategorySet)
            MyBase.New(categories)
        End Sub
    End Class

    Public Class TypeBinding
        Inherits ElementBinding

        Public Sub New(categories As CategorySet)
            MyBase.New(categories)
        End Sub
    End Class

    ''' <summary>A shared parameter bound in the project: the record of its binding ("Guid", "ParameterType",
    ''' "Group", "Binding" Instance or Type, "Categories" as BuiltInCategory numbers).</summary>
    Public Class SharedParameterElement
        Inherits Element

        Friend Function ToBinding() As ElementBinding
            Dim categories As New CategorySet()
            For Each number In GetProperty("Categories").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                categories.Insert(Document.Settings.Categories.Item(CType(Integer.Parse(number, CultureInfo.InvariantCulture), BuiltInCategory)))
            Next
            If GetProperty("Binding") = "Type" Then Return New TypeBinding(categories)
            Return New InstanceBinding(categories)
        End Function

        Friend Sub SetBinding(binding As ElementBinding, group As BuiltInParameterGroup)
            Dim numbers As New List(Of String)
            For Each category As Category In binding.Categories
                numbers.Add(category.Id.IntegerValue.ToString(CultureInfo.InvariantCulture))
            Next
            SetProperty("Categories", String.Join(",", numbers))
            SetProperty("Binding", If(TypeOf binding Is TypeBinding, "Type", "Instance"))
            SetProperty("Group", group.ToString())
        End Sub
    End Class

    ''' <summary>The project's parameter bindings, keyed by definition (shared ones by GUID, others by name).</summary>
    Public Class BindingMap
        Private ReadOnly _document As Document

        Friend Sub New(document As Document)
            _document = document
        End Sub

        Private Function Find(key As Definition) As SharedParameterElement
            Dim guid = If(TypeOf key Is ExternalDefinition, key.Record.Guid, "")
            For Each e In _document.Elements.Values
                Dim bound = TryCast(e, SharedParameterElement)
                If bound Is Nothing Then Continue For
                If guid <> "" AndAlso String.Equals(bound.GetProperty("Guid"), guid, StringComparison.OrdinalIgnoreCase) Then Return bound
                If guid = "" AndAlso bound.Name = key.Name Then Return bound
            Next
            Return Nothing
        End Function

        Public Function Contains(key As Definition) As Boolean
            Return Find(key) IsNot Nothing
        End Function

        Public ReadOnly Property Item(key As Definition) As Binding
            Get
                Dim bound = Find(key)
                Return If(bound Is Nothing, Nothing, bound.ToBinding())
            End Get
        End Property

        ''' <summary>False when the definition is bound already.</summary>
        Public Function Insert(key As Definition, item As Binding, parameterGroup As BuiltInParameterGroup) As Boolean
            _document.AssertModifiable()
            If Find(key) IsNot Nothing Then Return False
            Dim bound = DirectCast(_document.CreateElement(NameOf(SharedParameterElement), BuiltInCategory.INVALID, key.Name), SharedParameterElement)
            bound.SetProperty("Guid", If(TypeOf key Is ExternalDefinition, key.Record.Guid, ""))
            bound.SetProperty("ParameterType", key.ParameterType.ToString())
            Return Bind(bound, DirectCast(item, ElementBinding), parameterGroup)
        End Function

        ''' <summary>Replaces the binding of a bound definition (or binds it); elements of the new
        ''' categories get the parameter, those of categories no longer bound lose it.</summary>
        Public Function ReInsert(key As Definition, item As Binding, parameterGroup As BuiltInParameterGroup) As Boolean
            _document.AssertModifiable()
            Dim bound = Find(key)
            If bound Is Nothing Then Return Insert(key, item, parameterGroup)
            Return Bind(bound, DirectCast(item, ElementBinding), parameterGroup)
        End Function

        Private Function Bind(bound As SharedParameterElement, binding As ElementBinding, group As BuiltInParameterGroup) As Boolean
            If binding Is Nothing OrElse binding.Categories Is Nothing OrElse binding.Categories.IsEmpty Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The binding has no categories.")
            End If
            bound.SetBinding(binding, group)
            Dim categories As New HashSet(Of Integer)
            For Each category As Category In binding.Categories
                categories.Add(category.Id.IntegerValue)
            Next
            Dim forTypes = TypeOf binding Is TypeBinding
            Dim guid = bound.GetProperty("Guid")
            For Each e In _document.Elements.Values
                If TypeOf e Is SharedParameterElement Then Continue For
                Dim existing = e.Record.Parameters.Find(Function(p) If(guid <> "", String.Equals(p.Guid, guid, StringComparison.OrdinalIgnoreCase), p.Name = bound.Name AndAlso p.BuiltIn = BuiltInParameter.INVALID))
                Dim wanted = categories.Contains(CInt(e.Record.Category)) AndAlso (TypeOf e Is ElementType) = forTypes
                If wanted AndAlso existing Is Nothing Then
                    e.Record.Parameters.Add(NewRecord(bound, group))
                ElseIf Not wanted AndAlso existing IsNot Nothing Then
                    e.Record.Parameters.Remove(existing)
                End If
            Next
            Return True
        End Function

        Private Shared Function NewRecord(bound As SharedParameterElement, group As BuiltInParameterGroup) As ParameterRecord
            Dim type = DirectCast([Enum].Parse(GetType(ParameterType), bound.GetProperty("ParameterType")), ParameterType)
            Dim record As New ParameterRecord With {.Name = bound.Name, .Guid = bound.GetProperty("Guid"), .Group = group}
            Select Case type
                Case ParameterType.Integer : record.Storage = StorageType.Integer
                Case ParameterType.YesNo : record.Storage = StorageType.Integer : record.Type = type.ToString()
                Case ParameterType.Material, ParameterType.FamilyType : record.Storage = StorageType.ElementId : record.Type = type.ToString()
                Case ParameterType.Number : record.Storage = StorageType.Double
                Case ParameterType.Length : record.Storage = StorageType.Double : record.Unit = UnitType.UT_Length.ToString()
                Case ParameterType.Area : record.Storage = StorageType.Double : record.Unit = UnitType.UT_Area.ToString()
                Case ParameterType.Volume : record.Storage = StorageType.Double : record.Unit = UnitType.UT_Volume.ToString()
                Case ParameterType.Angle : record.Storage = StorageType.Double : record.Unit = UnitType.UT_Angle.ToString()
                Case ParameterType.Text : record.Storage = StorageType.String
                Case Else : record.Storage = StorageType.Double : record.Type = type.ToString()
            End Select
            Return record
        End Function
    End Class

    Partial Public Class Document
        Public ReadOnly Property ParameterBindings As BindingMap
            Get
                Return New BindingMap(Me)
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.Revit.Creation

    Partial Public Class Application
        Public Function NewInstanceBinding(categorySet As Autodesk.Revit.DB.CategorySet) As Autodesk.Revit.DB.InstanceBinding
            Return New Autodesk.Revit.DB.InstanceBinding(categorySet)
        End Function

        Public Function NewTypeBinding(categorySet As Autodesk.Revit.DB.CategorySet) As Autodesk.Revit.DB.TypeBinding
            Return New Autodesk.Revit.DB.TypeBinding(categorySet)
        End Function
    End Class

End Namespace
