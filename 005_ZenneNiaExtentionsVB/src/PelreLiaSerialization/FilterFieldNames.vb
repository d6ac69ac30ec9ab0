' Holds fixed string names for filter fields; each constant's value equals its own name, so
' callers can refer to a field without retyping the literal.
Namespace PelreLiaSerialization
Public Class FilterFieldNames
	Public Const Category As String = "Category"
	Public Const Level As String = "Level"
	Public Const Family As String = "Family"
	Public Const [Type] As String = "Type"

	Public Const RoomName As String = "RoomName"
	Public Const RoomNumber As String = "RoomNumber"
	Public Const Department As String = "Department"
	Public Const SpaceName As String = "SpaceName"
	Public Const Phase As String = "Phase"
	Public Const Id As String = "Id"
End Class
End Namespace
