' Part of the Revit stand-in (not a Revit type): the XML model file and the records that hold each
' element's state. Transactions roll back by restoring deep copies of these records.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports Autodesk.Revit.DB

Namespace RevitStandIn

    <XmlRoot("Model")>
    Public Class ModelRecord
        <XmlAttribute> Public Title As String
        <XmlAttribute, DefaultValue(False)> Public IsFamilyDocument As Boolean
        <XmlAttribute, DefaultValue(DisplayUnit.METRIC)> Public DisplayUnitSystem As DisplayUnit = DisplayUnit.METRIC
        <XmlAttribute, DefaultValue(-1)> Public ActiveViewId As Integer = -1
        ''' <summary>The project's display unit per unit type (Units, FormatOptions).</summary>
        <XmlElement("Units")> Public Units As New List(Of UnitRecord)
        <XmlElement("Element")> Public Elements As New List(Of ElementRecord)

        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(ModelRecord))

        Friend Shared Function Load(path As String) As ModelRecord
            Using reader As New StreamReader(path)
                Return DirectCast(Serializer.Deserialize(reader), ModelRecord)
            End Using
        End Function

        Friend Sub Save(path As String)
            Using writer As New StreamWriter(path)
                Serializer.Serialize(writer, Me)
            End Using
        End Sub

        ''' <summary>A deep copy, made by a round trip through the serializer.</summary>
        Friend Function Clone() As ModelRecord
            Using buffer As New MemoryStream()
                Serializer.Serialize(buffer, Me)
                buffer.Position = 0
                Return DirectCast(Serializer.Deserialize(buffer), ModelRecord)
            End Using
        End Function
    End Class

    ''' <summary>The whole state of one element. Parts of the stand-in add their own fields in partial files.</summary>
    Partial Public Class ElementRecord
        <XmlAttribute> Public Id As Integer
        <XmlAttribute> Public [Class] As String = "Element"
        <XmlAttribute> Public Name As String = ""
        <XmlAttribute> Public UniqueId As String
        <XmlAttribute, DefaultValue(BuiltInCategory.INVALID)> Public Category As BuiltInCategory = BuiltInCategory.INVALID
        <XmlAttribute, DefaultValue(-1)> Public TypeId As Integer = -1
        <XmlAttribute, DefaultValue(-1)> Public LevelId As Integer = -1
        <XmlAttribute, DefaultValue(-1)> Public HostId As Integer = -1
        <XmlElement("Parameter")> Public Parameters As New List(Of ParameterRecord)
        ''' <summary>Class-specific state as name/value pairs (invariant culture).</summary>
        <XmlElement("Property")> Public Properties As New List(Of PropertyRecord)
        ''' <summary>Layers of a wall, floor, ceiling or roof type (CompoundStructure), exterior first.</summary>
        <XmlElement("Layer")> Public Layers As New List(Of LayerRecord)
        ''' <summary>The parameters of a family's own document (Document.EditFamily, FamilyManager).</summary>
        <XmlElement("FamilyParameter")> Public FamilyParameters As New List(Of ParameterRecord)

        ''' <summary>A deep copy, made by a round trip through the serializer.</summary>
        Friend Function Clone() As ElementRecord
            Dim model As New ModelRecord()
            model.Elements.Add(Me)
            Return model.Clone().Elements(0)
        End Function
    End Class

    Public Class ParameterRecord
        <XmlAttribute> Public Name As String
        <XmlAttribute, DefaultValue(BuiltInParameter.INVALID)> Public BuiltIn As BuiltInParameter = BuiltInParameter.INVALID
        <XmlAttribute, DefaultValue("")> Public Guid As String = ""
        <XmlAttribute> Public Storage As StorageType = StorageType.String
        ''' <summary>The UnitType name of a measured value (UT_Length, UT_Area, ...); values are in internal units.</summary>
        <XmlAttribute, DefaultValue("")> Public Unit As String = ""
        ''' <summary>The ParameterType name where the storage type does not tell it (YesNo, Material, ...).</summary>
        <XmlAttribute, DefaultValue("")> Public Type As String = ""
        <XmlAttribute, DefaultValue(BuiltInParameterGroup.INVALID)> Public Group As BuiltInParameterGroup = BuiltInParameterGroup.INVALID
        <XmlAttribute, DefaultValue(False)> Public [ReadOnly] As Boolean
        <XmlAttribute, DefaultValue("")> Public Value As String = ""
    End Class

    Public Class LayerRecord
        <XmlAttribute> Public Width As Double
        <XmlAttribute, DefaultValue(-1)> Public MaterialId As Integer = -1
        <XmlAttribute, DefaultValue(MaterialFunctionAssignment.Structure)> Public [Function] As MaterialFunctionAssignment = MaterialFunctionAssignment.Structure
        <XmlAttribute, DefaultValue(False)> Public Core As Boolean
    End Class

    Public Class UnitRecord
        <XmlAttribute> Public UnitType As UnitType
        <XmlAttribute> Public DisplayUnits As DisplayUnitType
        <XmlAttribute, DefaultValue(0.01)> Public Accuracy As Double = 0.01
    End Class

    Public Class PropertyRecord
        <XmlAttribute> Public Name As String
        <XmlAttribute> Public Value As String
    End Class

End Namespace
