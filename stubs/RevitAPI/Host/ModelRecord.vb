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
        <XmlElement("Element")> Public Elements As New List(Of ElementRecord)

        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(ModelRecord))

        Public Shared Function Load(path As String) As ModelRecord
            Using reader As New StreamReader(path)
                Return DirectCast(Serializer.Deserialize(reader), ModelRecord)
            End Using
        End Function

        Public Sub Save(path As String)
            Using writer As New StreamWriter(path)
                Serializer.Serialize(writer, Me)
            End Using
        End Sub

        ''' <summary>A deep copy, made by a round trip through the serializer.</summary>
        Public Function Clone() As ModelRecord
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
    End Class

    Public Class ParameterRecord
        <XmlAttribute> Public Name As String
        <XmlAttribute, DefaultValue(BuiltInParameter.INVALID)> Public BuiltIn As BuiltInParameter = BuiltInParameter.INVALID
        <XmlAttribute, DefaultValue("")> Public Guid As String = ""
        <XmlAttribute> Public Storage As StorageType = StorageType.String
        <XmlAttribute, DefaultValue("")> Public Unit As String = ""
        <XmlAttribute, DefaultValue(False)> Public [ReadOnly] As Boolean
        <XmlAttribute, DefaultValue("")> Public Value As String = ""
    End Class

    Public Class PropertyRecord
        <XmlAttribute> Public Name As String
        <XmlAttribute> Public Value As String
    End Class

End Namespace
