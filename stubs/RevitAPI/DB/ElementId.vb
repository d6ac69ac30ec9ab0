' Stand-in for Autodesk.Revit.DB.ElementId (Revit API, not available here).
Namespace Autodesk.Revit.DB

    Public Class ElementId
        Implements IComparable(Of ElementId)

        Private ReadOnly _value As Integer

        Public Sub New(id As Integer)
            _value = id
        End Sub

        Public Sub New(category As BuiltInCategory)
            _value = CInt(category)
        End Sub

        Public Sub New(parameter As BuiltInParameter)
            _value = CInt(parameter)
        End Sub

        Public ReadOnly Property IntegerValue As Integer
            Get
                Return _value
            End Get
        End Property

        Public Shared ReadOnly Property InvalidElementId As ElementId
            Get
                Return New ElementId(-1)
            End Get
        End Property

        Public Function CompareTo(other As ElementId) As Integer Implements IComparable(Of ElementId).CompareTo
            Return _value.CompareTo(other._value)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ElementId)
            Return other IsNot Nothing AndAlso other._value = _value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _value
        End Function

        Public Overrides Function ToString() As String
            Return _value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a._value = b._value
        End Operator

        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not a = b
        End Operator
    End Class

End Namespace
