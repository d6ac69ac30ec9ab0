' Stand-in for the shared parameter file API of Autodesk.Revit.DB (DefinitionFile, DefinitionGroups,
' DefinitionGroup, Definitions; Revit API, not available here): reads Revit's tab-separated shared
' parameter text file (*GROUP and *PARAM sections).
Imports System.IO
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class DefinitionFile
        Private ReadOnly _groups As New DefinitionGroups()

        Friend Sub New(filename As String)
            Dim groupsById As New Dictionary(Of String, DefinitionGroup)
            Dim paramColumns As String() = Nothing
            Dim groupColumns As String() = Nothing
            For Each line In File.ReadAllLines(filename)
                Dim fields = line.Split(ControlChars.Tab)
                Select Case fields(0)
                    Case "*GROUP" : groupColumns = fields
                    Case "*PARAM" : paramColumns = fields
                    Case "GROUP"
                        Dim group As New DefinitionGroup(Field(groupColumns, fields, "NAME"))
                        groupsById(Field(groupColumns, fields, "ID")) = group
                        _groups.Items.Add(group)
                    Case "PARAM"
                        ' Only name, GUID and data type are kept from a row here, unlike Revit,
                        ' whose definitions also carry the row's description, visibility and
                        ' whether users may modify the value.
                        Dim record As New ParameterRecord With {
                            .Name = Field(paramColumns, fields, "NAME"),
                            .Guid = Field(paramColumns, fields, "GUID"),
                            .Type = TypeName(Field(paramColumns, fields, "DATATYPE"))}
                        Dim group As DefinitionGroup = Nothing
                        If groupsById.TryGetValue(Field(paramColumns, fields, "GROUP"), group) Then group.Definitions.Items.Add(New ExternalDefinition(record))
                End Select
            Next
            Attach(filename)
        End Sub

        Private Shared Function Field(columns As String(), fields As String(), name As String) As String
            If columns Is Nothing Then Throw New InvalidDataException("The shared parameter file has no header for its rows.")
            Dim index = Array.IndexOf(columns, name)
            Return If(index > 0 AndAlso index < fields.Length, fields(index), "")
        End Function

        ''' <summary>The file's DATATYPE ("TEXT", "YESNO", ...) as a ParameterType name.</summary>
        Private Shared Function TypeName(dataType As String) As String
            For Each name In [Enum].GetNames(GetType(ParameterType))
                If String.Equals(name, dataType, StringComparison.OrdinalIgnoreCase) Then Return name
            Next
            Return ParameterType.Invalid.ToString()
        End Function

        Public ReadOnly Property Groups As DefinitionGroups
            Get
                Return _groups
            End Get
        End Property
    End Class

    Partial Public Class DefinitionGroups
        Inherits ObjectArray(Of DefinitionGroup)

        Default Public ReadOnly Property Item(name As String) As DefinitionGroup
            Get
                Return Items.Find(Function(g) g.Name = name)
            End Get
        End Property
    End Class

    Partial Public Class DefinitionGroup
        Private ReadOnly _name As String
        Private ReadOnly _definitions As New Definitions()

        Friend Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Definitions As Definitions
            Get
                Return _definitions
            End Get
        End Property
    End Class

    Partial Public Class Definitions
        Inherits ObjectArray(Of Definition)

        Default Public ReadOnly Property Item(name As String) As Definition
            Get
                Return Items.Find(Function(d) d.Name = name)
            End Get
        End Property
    End Class

End Namespace
