' Stand-in for Autodesk.Revit.DB.Parameter and its definition (Revit API, not available here).
Imports System.Globalization
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Partial Public Class Parameter

        Private ReadOnly _element As Element
        Friend ReadOnly Record As ParameterRecord

        Friend Sub New(element As Element, record As ParameterRecord)
            _element = element
            Me.Record = record
        End Sub

        Public ReadOnly Property Element As Element
            Get
                Return _element
            End Get
        End Property

        Public ReadOnly Property StorageType As StorageType
            Get
                Return Record.Storage
            End Get
        End Property

        Public ReadOnly Property Definition As Definition
            Get
                Return New InternalDefinition(Record)
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean
            Get
                Return Record.ReadOnly
            End Get
        End Property

        Public ReadOnly Property IsShared As Boolean
            Get
                Return Record.Guid <> ""
            End Get
        End Property

        Public ReadOnly Property GUID As Guid
            Get
                If Record.Guid = "" Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The parameter is not a shared parameter.")
                Return New Guid(Record.Guid)
            End Get
        End Property

        Public ReadOnly Property HasValue As Boolean
            Get
                Return Record.Value <> ""
            End Get
        End Property

        Public Function AsDouble() As Double
            If Record.Storage <> StorageType.Double OrElse Record.Value = "" Then Return 0
            Return Double.Parse(Record.Value, CultureInfo.InvariantCulture)
        End Function

        Public Function AsInteger() As Integer
            If Record.Storage <> StorageType.Integer OrElse Record.Value = "" Then Return 0
            Return Integer.Parse(Record.Value, CultureInfo.InvariantCulture)
        End Function

        Public Function AsString() As String
            If Record.Storage <> StorageType.String Then Return Nothing
            Return Record.Value
        End Function

        Public Function AsElementId() As ElementId
            If Record.Storage <> StorageType.ElementId OrElse Record.Value = "" Then Return ElementId.InvalidElementId
            Return New ElementId(Integer.Parse(Record.Value, CultureInfo.InvariantCulture))
        End Function

        Public Function [Set](value As Double) As Boolean
            Return Store(StorageType.Double, value.ToString("R", CultureInfo.InvariantCulture))
        End Function

        Public Function [Set](value As Integer) As Boolean
            Return Store(StorageType.Integer, value.ToString(CultureInfo.InvariantCulture))
        End Function

        Public Function [Set](value As String) As Boolean
            Return Store(StorageType.String, If(value, ""))
        End Function

        Public Function [Set](value As ElementId) As Boolean
            Return Store(StorageType.ElementId, value.IntegerValue.ToString(CultureInfo.InvariantCulture))
        End Function

        Private Function Store(kind As StorageType, text As String) As Boolean
            If Record.ReadOnly Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The parameter is read-only.")
            If _element IsNot Nothing AndAlso _element.Document IsNot Nothing Then _element.Document.AssertModifiable()
            If Record.Storage <> kind Then Return False
            Record.Value = text
            Return True
        End Function
    End Class

    Public MustInherit Class Definition
        Friend ReadOnly Record As ParameterRecord

        Friend Sub New(record As ParameterRecord)
            Me.Record = record
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Record.Name
            End Get
        End Property
    End Class

    Partial Public Class InternalDefinition
        Inherits Definition

        Friend Sub New(record As ParameterRecord)
            MyBase.New(record)
        End Sub

        Public ReadOnly Property BuiltInParameter As BuiltInParameter
            Get
                Return Record.BuiltIn
            End Get
        End Property
    End Class

    Public Class ParameterSet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Parameter)

        Public Function Insert(item As Parameter) As Boolean
            _items.Add(item)
            Return True
        End Function

        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return _items.Count = 0
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace
