' Makes a generic Dictionary round-trip through XmlSerializer by writing each entry as an item
' element that holds a key element and a value element. Each of these wraps the XmlSerializer
' output for the key or value type. ReadXml consumes the exact layout that WriteXml produces, so
' the two must change together.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace PelreLiaSerialization
<XmlRoot("dictionary")> _
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements IXmlSerializable

#Region "IXmlSerializable Members"
    Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' The reader starts on the dictionary's own element. An empty element is consumed by the first
    ''' Read, and then the method returns with no entries.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        Dim keySerializer As New XmlSerializer(GetType(TKey))
        Dim valueSerializer As New XmlSerializer(GetType(TValue))

        Dim wasEmpty As Boolean = reader.IsEmptyElement
        reader.Read()

        If wasEmpty Then
            Return
        End If

        While reader.NodeType <> XmlNodeType.EndElement
            reader.ReadStartElement("item")

            reader.ReadStartElement("key")
            Dim key As TKey = DirectCast(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()

            reader.ReadStartElement("value")
            Dim value As TValue = DirectCast(valueSerializer.Deserialize(reader), TValue)
            reader.ReadEndElement()

            ' Dictionary.Add throws ArgumentException if the XML holds the same key twice.
            Me.Add(key, value)

            reader.ReadEndElement()
            ' Skips whitespace between items so the loop test sees the next item or the closing
            ' tag.
            reader.MoveToContent()
        End While
        ' Consumes the dictionary's closing tag so the caller's reader sits after this element.
        reader.ReadEndElement()
    End Sub

    ''' <summary>
    ''' Writes only the items. The outer element is written by the calling XmlSerializer under the
    ''' XmlRoot name "dictionary".
    ''' </summary>
    Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        Dim keySerializer As New XmlSerializer(GetType(TKey))
        Dim valueSerializer As New XmlSerializer(GetType(TValue))

        Dim key As TKey
        Dim value As TValue
        For Each key In Me.Keys
            writer.WriteStartElement("item")

            writer.WriteStartElement("key")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()

            writer.WriteStartElement("value")
            value = Me(key)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next
    End Sub
#End Region

End Class
End Namespace
