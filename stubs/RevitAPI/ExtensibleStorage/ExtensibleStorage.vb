' Stand-in for Autodesk.Revit.DB.ExtensibleStorage (Revit API, not available here): schemas kept in
' memory by GUID, entities kept per element in its ElementRecord. Each stored entity carries its
' schema's definition, so reading a model file puts its schemas back in memory, as Revit does when a
' document with entities opens.
Imports System.Globalization
Imports System.Xml.Serialization
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports RevitStandIn

Namespace Autodesk.Revit.DB.ExtensibleStorage

    ''' <summary>
    ''' Only Public is defined in this stub; Revit's AccessLevel also has Vendor and Application, so
    ''' here no read or write restriction can be set or enforced.
    ''' </summary>
    Public Enum AccessLevel
        [Public] = 1
    End Enum

    Partial Public Class Schema
        Friend Shared ReadOnly InMemory As New Dictionary(Of Guid, Schema)

        Friend ReadOnly Definition As SchemaRecord
        Private ReadOnly _fields As New List(Of Field)

        Friend Sub New(definition As SchemaRecord)
            Me.Definition = definition
            For Each f In definition.Fields
                _fields.Add(New Field(Me, f))
            Next
        End Sub

        Public ReadOnly Property GUID As Guid
            Get
                Return New Guid(Definition.Guid)
            End Get
        End Property

        Public ReadOnly Property SchemaName As String
            Get
                Return Definition.Name
            End Get
        End Property

        Public ReadOnly Property VendorId As String
            Get
                Return Definition.VendorId
            End Get
        End Property

        Public ReadOnly Property Documentation As String
            Get
                Return Definition.Documentation
            End Get
        End Property

        Public ReadOnly Property WriteAccessLevel As AccessLevel
            Get
                Return Definition.WriteAccess
            End Get
        End Property

        Public Function GetField(fieldName As String) As Field
            Return _fields.Find(Function(f) f.FieldName = fieldName)
        End Function

        Public Shared Function Lookup(guid As Guid) As Schema
            Dim found As Schema = Nothing
            InMemory.TryGetValue(guid, found)
            Return found
        End Function

        Public Shared Function ListSchemas() As IList(Of Schema)
            Return New List(Of Schema)(InMemory.Values)
        End Function

        ''' <summary>Erases the schema's entities from every open document and the schema from memory.</summary>
        Public Shared Sub EraseSchemaAndAllEntities(schema As Schema, overrideWriteAccessWithUserPermission As Boolean)
            ' The override flag is ignored and no write-access check is made in this stub, since
            ' only Public access exists here.
            If schema Is Nothing Then Throw New ArgumentNullException(NameOf(schema))
            Dim guidText = schema.Definition.Guid
            For Each document In Session.OpenDocuments
                For Each e In document.Elements.Values
                    e.Record.Entities.RemoveAll(Function(r) r.SchemaGuid = guidText)
                Next
            Next
            InMemory.Remove(schema.GUID)
        End Sub

        ''' <summary>Puts a stored definition in memory unless a schema with its GUID is there already.</summary>
        Friend Shared Function Register(definition As SchemaRecord) As Schema
            Dim guid As New Guid(definition.Guid)
            Dim found As Schema = Nothing
            If Not InMemory.TryGetValue(guid, found) Then
                found = New Schema(definition)
                InMemory.Add(guid, found)
            End If
            Return found
        End Function
    End Class

    Partial Public Class Field
        Private ReadOnly _schema As Schema
        Friend ReadOnly Definition As FieldRecord

        Friend Sub New(schema As Schema, definition As FieldRecord)
            _schema = schema
            Me.Definition = definition
        End Sub

        Public ReadOnly Property FieldName As String
            Get
                Return Definition.Name
            End Get
        End Property

        Public ReadOnly Property Schema As Schema
            Get
                Return _schema
            End Get
        End Property

        Public ReadOnly Property ValueType As Type
            Get
                Return StoredValue.TypeNamed(Definition.ValueType)
            End Get
        End Property

        Public ReadOnly Property KeyType As Type
            Get
                Return StoredValue.TypeNamed(Definition.KeyType)
            End Get
        End Property

        ''' <summary>The value an entity holds for this field before one is set.</summary>
        Friend Function DefaultValue() As Object
            Select Case Definition.Container
                Case FieldRecord.MapContainer
                    Return Activator.CreateInstance(GetType(Dictionary(Of ,)).MakeGenericType(KeyType, ValueType))
                Case Else
                    Return StoredValue.DefaultOf(ValueType)
            End Select
        End Function
    End Class

    Partial Public Class SchemaBuilder
        Private ReadOnly _definition As SchemaRecord

        Public Sub New(guid As Guid)
            _definition = New SchemaRecord With {.Guid = guid.ToString()}
        End Sub

        Public Function SetSchemaName(schemaName As String) As SchemaBuilder
            ' The name is stored unchecked in this stub, while Revit's SchemaBuilder refuses names
            ' that SchemaBuilder.AcceptableName rejects.
            _definition.Name = schemaName
            Return Me
        End Function

        Public Function SetVendorId(vendorId As String) As SchemaBuilder
            ' Stored unchecked here as well, while Revit validates the vendor id
            ' (SchemaBuilder.VendorIdIsValid).
            _definition.VendorId = vendorId
            Return Me
        End Function

        Public Function SetDocumentation(documentation As String) As SchemaBuilder
            _definition.Documentation = documentation
            Return Me
        End Function

        Public Function SetReadAccessLevel(readAccessLevel As AccessLevel) As SchemaBuilder
            _definition.ReadAccess = readAccessLevel
            Return Me
        End Function

        Public Function SetWriteAccessLevel(writeAccessLevel As AccessLevel) As SchemaBuilder
            _definition.WriteAccess = writeAccessLevel
            Return Me
        End Function

        Public Function AddSimpleField(fieldName As String, fieldType As Type) As FieldBuilder
            ' Any type is accepted in this stub, while Revit rejects field types it does not
            ' support and expects a unit on floating-point fields.
            Return AddField(fieldName, FieldRecord.SimpleContainer, Nothing, fieldType)
        End Function

        Public Function AddMapField(fieldName As String, keyType As Type, valueType As Type) As FieldBuilder
            ' Revit's SchemaBuilder also has AddArrayField; this stub offers only simple and map
            ' fields.
            Return AddField(fieldName, FieldRecord.MapContainer, keyType, valueType)
        End Function

        Private Function AddField(fieldName As String, container As String, keyType As Type, valueType As Type) As FieldBuilder
            If _definition.Fields.Exists(Function(f) f.Name = fieldName) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("A field named " & fieldName & " is already in the schema.")
            End If
            Dim field As New FieldRecord With {.Name = fieldName, .Container = container, .ValueType = valueType.FullName,
                                               .KeyType = If(keyType Is Nothing, Nothing, keyType.FullName)}
            _definition.Fields.Add(field)
            Return New FieldBuilder(field)
        End Function

        Public Function Finish() As Schema
            If Schema.Lookup(New Guid(_definition.Guid)) IsNot Nothing Then
                Throw New Autodesk.Revit.Exceptions.InvalidOperationException("A schema with this GUID is already in memory.")
            End If
            Return Schema.Register(_definition)
        End Function
    End Class

    Partial Public Class FieldBuilder
        Private ReadOnly _definition As FieldRecord

        Friend Sub New(definition As FieldRecord)
            _definition = definition
        End Sub

        Public Function SetDocumentation(documentation As String) As FieldBuilder
            _definition.Documentation = documentation
            Return Me
        End Function
    End Class

    ''' <summary>A set of field values of one schema; a copy, written to an element by Element.SetEntity.</summary>
    Partial Public Class Entity
        Private ReadOnly _schema As Schema
        Friend ReadOnly Values As New Dictionary(Of String, Object)

        ''' <summary>An invalid entity, as Element.GetEntity gives when the element has none.</summary>
        Public Sub New()
        End Sub

        Public Sub New(schema As Schema)
            If schema Is Nothing Then Throw New ArgumentNullException(NameOf(schema))
            _schema = schema
        End Sub

        Public ReadOnly Property Schema As Schema
            Get
                Return _schema
            End Get
        End Property

        Public Function IsValid() As Boolean
            Return _schema IsNot Nothing
        End Function

        Public Function [Get](Of FieldType)(fieldName As String) As FieldType
            ' Revit also has Get and Set overloads taking a unit, which measured double, XYZ and
            ' UV fields need there; this stub has none and keeps such values as given.
            Return [Get](Of FieldType)(FieldOf(fieldName))
        End Function

        Public Function [Get](Of FieldType)(field As Field) As FieldType
            CheckField(field)
            Dim value As Object = Nothing
            If Not Values.TryGetValue(field.FieldName, value) Then value = field.DefaultValue()
            Return DirectCast(StoredValue.Copy(value), FieldType)
        End Function

        Public Sub [Set](Of FieldType)(fieldName As String, value As FieldType)
            [Set](Of FieldType)(FieldOf(fieldName), value)
        End Sub

        Public Sub [Set](Of FieldType)(field As Field, value As FieldType)
            CheckField(field)
            Values(field.FieldName) = StoredValue.Copy(value)
        End Sub

        Private Function FieldOf(fieldName As String) As Field
            If _schema Is Nothing Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The entity is not valid.")
            Dim field = _schema.GetField(fieldName)
            If field Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The schema has no field named " & fieldName & ".")
            Return field
        End Function

        Private Sub CheckField(field As Field)
            If field Is Nothing Then Throw New ArgumentNullException(NameOf(field))
            If _schema Is Nothing Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The entity is not valid.")
            If field.Schema IsNot _schema Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The field belongs to another schema.")
        End Sub

        ''' <summary>The record that keeps this entity in the model file.</summary>
        Friend Function ToRecord() As EntityRecord
            Dim record As New EntityRecord With {.Schema = _schema.Definition}
            For Each pair In Values
                Dim value As New FieldValueRecord With {.Name = pair.Key}
                Dim map = TryCast(pair.Value, IDictionary)
                If map IsNot Nothing Then
                    For Each entry As DictionaryEntry In map
                        value.Items.Add(New ItemRecord With {.Key = StoredValue.ToText(entry.Key), .Value = StoredValue.ToText(entry.Value)})
                    Next
                Else
                    value.Value = StoredValue.ToText(pair.Value)
                End If
                record.Fields.Add(value)
            Next
            Return record
        End Function

        Friend Shared Function FromRecord(record As EntityRecord) As Entity
            Dim entity As New Entity(Schema.Register(record.Schema))
            For Each value In record.Fields
                Dim field = entity._schema.GetField(value.Name)
                If field Is Nothing Then Continue For
                Dim stored = field.DefaultValue()
                If field.Definition.Container = FieldRecord.MapContainer Then
                    For Each item In value.Items
                        DirectCast(stored, IDictionary).Add(StoredValue.FromText(item.Key, field.KeyType), StoredValue.FromText(item.Value, field.ValueType))
                    Next
                ElseIf value.Value IsNot Nothing Then
                    stored = StoredValue.FromText(value.Value, field.ValueType)
                End If
                entity.Values(field.FieldName) = stored
            Next
            Return entity
        End Function
    End Class

    ''' <summary>How the stand-in writes field values as text (invariant culture) and copies containers.</summary>
    Friend NotInheritable Class StoredValue
        Private Sub New()
        End Sub

        Public Shared Function TypeNamed(name As String) As Type
            If name Is Nothing Then Return Nothing
            Return If(Type.GetType(name), GetType(Element).Assembly.GetType(name))
        End Function

        Public Shared Function DefaultOf(type As Type) As Object
            If type Is GetType(String) Then Return ""
            If type Is GetType(ElementId) Then Return ElementId.InvalidElementId
            If type.IsValueType Then Return Activator.CreateInstance(type)
            Return Nothing
        End Function

        Public Shared Function ToText(value As Object) As String
            If value Is Nothing Then Return Nothing
            If TypeOf value Is ElementId Then Return DirectCast(value, ElementId).IntegerValue.ToString(CultureInfo.InvariantCulture)
            If TypeOf value Is Guid Then Return value.ToString()
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Public Shared Function FromText(text As String, type As Type) As Object
            If text Is Nothing Then Return DefaultOf(type)
            If type Is GetType(ElementId) Then Return New ElementId(Integer.Parse(text, CultureInfo.InvariantCulture))
            If type Is GetType(Guid) Then Return New Guid(text)
            Return Convert.ChangeType(text, type, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Maps are copied, so an entity never shares one with its caller.</summary>
        Public Shared Function Copy(value As Object) As Object
            Dim map = TryCast(value, IDictionary)
            If map Is Nothing Then Return value
            Dim copied = DirectCast(Activator.CreateInstance(GetType(Dictionary(Of ,)).MakeGenericType(value.GetType().GetGenericArguments())), IDictionary)
            For Each entry As DictionaryEntry In map
                copied.Add(entry.Key, entry.Value)
            Next
            Return copied
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    Partial Public Class Element

        ''' <summary>The element's entity of the schema; an invalid entity when it has none.</summary>
        Public Function GetEntity(schema As Schema) As Entity
            If schema Is Nothing Then Throw New ArgumentNullException(NameOf(schema))
            Dim guidText = schema.Definition.Guid
            Dim found = Record.Entities.Find(Function(r) r.SchemaGuid = guidText)
            If found Is Nothing Then Return New Entity()
            Return Entity.FromRecord(found)
        End Function

        Public Sub SetEntity(entity As Entity)
            If entity Is Nothing Then Throw New ArgumentNullException(NameOf(entity))
            If Not entity.IsValid() Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The entity is not valid.")
            Document.AssertModifiable()
            Dim guidText = entity.Schema.Definition.Guid
            Record.Entities.RemoveAll(Function(r) r.SchemaGuid = guidText)
            Record.Entities.Add(entity.ToRecord())
        End Sub
    End Class

End Namespace

Namespace RevitStandIn

    Partial Public Class ElementRecord
        <XmlElement("Entity")> Public Entities As New List(Of EntityRecord)
    End Class

    ''' <summary>One entity in the model file, with its schema's definition.</summary>
    Public Class EntityRecord
        Private _schema As SchemaRecord

        ''' <summary>Reading it puts the schema in memory (when no schema of its GUID is there yet).</summary>
        <XmlElement("Schema")>
        Public Property Schema As SchemaRecord
            Get
                Return _schema
            End Get
            Set(value As SchemaRecord)
                _schema = value
                If value IsNot Nothing Then Autodesk.Revit.DB.ExtensibleStorage.Schema.Register(value)
            End Set
        End Property

        <XmlElement("Field")> Public Fields As New List(Of FieldValueRecord)

        Friend ReadOnly Property SchemaGuid As String
            Get
                Return _schema.Guid
            End Get
        End Property
    End Class

    Public Class SchemaRecord
        <XmlAttribute> Public Guid As String
        <XmlAttribute> Public Name As String
        <XmlAttribute> Public VendorId As String
        <XmlAttribute> Public Documentation As String
        <XmlAttribute> Public ReadAccess As AccessLevel = AccessLevel.Public
        <XmlAttribute> Public WriteAccess As AccessLevel = AccessLevel.Public
        <XmlElement("Field")> Public Fields As New List(Of FieldRecord)
    End Class

    Public Class FieldRecord
        Friend Const SimpleContainer = "Simple"
        Friend Const MapContainer = "Map"

        <XmlAttribute> Public Name As String
        <XmlAttribute> Public Container As String = SimpleContainer
        <XmlAttribute> Public ValueType As String
        <XmlAttribute> Public KeyType As String
        <XmlAttribute> Public Documentation As String
    End Class

    Public Class FieldValueRecord
        <XmlAttribute> Public Name As String
        <XmlAttribute> Public Value As String
        <XmlElement("Item")> Public Items As New List(Of ItemRecord)
    End Class

    Public Class ItemRecord
        <XmlAttribute> Public Key As String
        <XmlAttribute> Public Value As String
    End Class

End Namespace
