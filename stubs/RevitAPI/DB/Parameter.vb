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

        Public ReadOnly Property Id As ElementId
            Get
                ' This stub builds the id from the record's built-in parameter value for every
                ' parameter, while Revit gives a shared or project parameter the id of its
                ' ParameterElement.
                Return New ElementId(Record.BuiltIn)
            End Get
        End Property

        ''' <summary>The project's display unit for this parameter's unit type.</summary>
        Public ReadOnly Property DisplayUnitType As DisplayUnitType
            Get
                Dim unit = Definition.UnitType
                If unit = UnitType.UT_Undefined Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The parameter has no unit.")
                Return _element.Document.GetUnits().GetFormatOptions(unit).DisplayUnits
            End Get
        End Property

        ''' <summary>The value as Revit shows it: a measure in the project's display unit, Yes/No, an element's name, or the text.</summary>
        Public Function AsValueString() As String
            Select Case Record.Storage
                Case StorageType.Double
                    If Record.Value = "" Then Return Nothing
                    Return UnitFormatUtils.Format(_element.Document.GetUnits(), Definition.UnitType, AsDouble(), False, False)
                Case StorageType.Integer
                    If Record.Value = "" Then Return Nothing
                    If Definition.ParameterType = ParameterType.YesNo Then Return If(AsInteger() <> 0, "Yes", "No")
                    Return AsInteger().ToString(CultureInfo.CurrentCulture)
                Case StorageType.ElementId
                    Dim target = _element.Document.GetElement(AsElementId())
                    If Record.BuiltIn = BuiltInParameter.ELEM_FAMILY_PARAM AndAlso TypeOf target Is ElementType Then Return DirectCast(target, ElementType).FamilyName
                    Return If(target Is Nothing, Nothing, target.Name)
                Case StorageType.String
                    Return Record.Value
            End Select
            Return Nothing
        End Function

        ''' <summary>Sets a number or measure from text in the project's display unit.</summary>
        Public Function SetValueString(valueString As String) As Boolean
            Select Case Record.Storage
                Case StorageType.Double
                    Dim value As Double
                    If Not UnitFormatUtils.TryParse(_element.Document.GetUnits(), Definition.UnitType, valueString, value) Then Return False
                    Return [Set](value)
                Case StorageType.Integer
                    Dim value As Integer
                    If Not Integer.TryParse(valueString, NumberStyles.Integer, CultureInfo.CurrentCulture, value) Then Return False
                    Return [Set](value)
            End Select
            Return False
        End Function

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
            ' A null id fails here with a null reference, while Revit rejects a null argument with
            ' its ArgumentNullException.
            Return Store(StorageType.ElementId, value.IntegerValue.ToString(CultureInfo.InvariantCulture))
        End Function

        Private Function Store(kind As StorageType, text As String) As Boolean
            If Record.ReadOnly Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The parameter is read-only.")
            If _element IsNot Nothing AndAlso _element.Document IsNot Nothing Then _element.Document.AssertModifiable()
            If Record.Storage <> kind Then Return False
            ' A family instance's elevation from its level or offset from its host moves it, as in Revit.
            If TypeOf _element Is FamilyInstance AndAlso (Record.BuiltIn = BuiltInParameter.INSTANCE_ELEVATION_PARAM OrElse Record.BuiltIn = BuiltInParameter.INSTANCE_FREE_HOST_OFFSET_PARAM) Then
                ElementGeometry.MoveElement(_element, New XYZ(0, 0, Double.Parse(text, CultureInfo.InvariantCulture) - AsDouble()))
            End If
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
                If String.IsNullOrEmpty(Record.Name) AndAlso Record.BuiltIn <> BuiltInParameter.INVALID Then Return LabelUtils.GetLabelFor(Record.BuiltIn)
                Return Record.Name
            End Get
        End Property

        Public ReadOnly Property UnitType As UnitType
            Get
                If Record.Unit = "" Then Return UnitType.UT_Undefined
                Return DirectCast([Enum].Parse(GetType(UnitType), Record.Unit), UnitType)
            End Get
        End Property

        Public ReadOnly Property ParameterType As ParameterType
            Get
                If Record.Type <> "" Then Return DirectCast([Enum].Parse(GetType(ParameterType), Record.Type), ParameterType)
                ' When the record names no type, this stub infers one from storage and unit: a
                ' double with any other unit becomes Number, and an integer becomes Integer even
                ' when it holds a Yes/No value. A Revit definition carries its own type, such as
                ' YesNo or Currency.
                Select Case Record.Storage
                    Case StorageType.String : Return ParameterType.Text
                    Case StorageType.Integer : Return ParameterType.Integer
                    Case StorageType.Double
                        Select Case UnitType
                            Case UnitType.UT_Length : Return ParameterType.Length
                            Case UnitType.UT_Area : Return ParameterType.Area
                            Case UnitType.UT_Volume : Return ParameterType.Volume
                            Case UnitType.UT_Angle : Return ParameterType.Angle
                        End Select
                        Return ParameterType.Number
                End Select
                Return ParameterType.Invalid
            End Get
        End Property

        Public ReadOnly Property ParameterGroup As BuiltInParameterGroup
            Get
                Return Record.Group
            End Get
        End Property
    End Class

    ''' <summary>A definition read from a shared parameter file.</summary>
    Partial Public Class ExternalDefinition
        Inherits Definition

        Friend Sub New(record As ParameterRecord)
            MyBase.New(record)
        End Sub

        Public ReadOnly Property GUID As Guid
            Get
                Return New Guid(Record.Guid)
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
        Inherits ObjectArray(Of Parameter)
    End Class

End Namespace
