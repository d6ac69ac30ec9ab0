''' <summary>
''' Groups a line, family instance, number, room number and name, and offset.
''' </summary>
Friend Class zaltezaPlintusData
	Public Line As Autodesk.Revit.DB.Line
	Public FamilyInstance As Autodesk.Revit.DB.FamilyInstance
	Public Number As Integer
	Public RoomNumber As String
	Public RoomName As String
	Public Offset As Double
End Class
