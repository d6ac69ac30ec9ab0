' Clips the active 3D view's section box vertically to the levels of the selected elements, and
' can later put back the box that was there before the first clip. The shared _originalBox is
' saved on the first clip call and kept through later clips. ResetSectionBox restores it and
' clears it. Clipping runs in a sub-transaction when a transaction is already open, and otherwise
' in its own transaction.
Imports System.Runtime.InteropServices
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Public Class DynamicSectionBox

	''' <summary>
	''' Box from before the first clip. Nothing means there is no clip to undo.
	''' </summary>
	Private Shared _originalBox As BoundingBoxXYZ = Nothing

	Public Shared Sub ResetSectionBox(doc As UIDocument)

		Dim view3d = TryCast(doc.Document.ActiveView, View3D)
		If view3d Is Nothing Then Exit Sub
		' With no saved box there is nothing to restore, so the view is left unchanged.
		If _originalBox Is Nothing Then Exit Sub

		TelveTor.Geometry.BoundingBoxUtils.SetSectionBox(view3d, _originalBox)
		_originalBox = Nothing

	End Sub

	Public Shared Sub BoxLevelsWithSelectedElements(doc As UIDocument, filter As ElementFilterInfo, elementSet As IEnumerable(Of ElementInfo))

		Dim t As Transaction = Nothing
		Dim subT As SubTransaction = Nothing
		Try
			Dim view3d = TryCast(doc.Document.ActiveView, View3D)
			If view3d Is Nothing Then Exit Sub

			Dim needCommit As Boolean = False

			t = New Transaction(doc.Document)
			subT = New SubTransaction(doc.Document)
			Dim transactionState As Boolean = True

			' A document that is already modifiable has an open transaction, so a sub-transaction
			' is nested instead of a new one; needCommit records which of the two to commit.
			If doc.Document.IsModifiable = True Then
				transactionState = subT.Start() = TransactionStatus.Started
			Else
				needCommit = True
				transactionState = t.Start("SectionBox") = TransactionStatus.Started
			End If


			If transactionState = False Then Exit Sub

			If _originalBox Is Nothing Then
				_originalBox = TelveTor.Geometry.BoundingBoxUtils.GetSectionBox(view3d)
			End If
			Dim elevationTop As Double
			Dim bb As New BoundingBoxXYZ With {.Min = TelveTor.Geometry.BoundingBoxUtils.GetSectionBox(view3d).Min, .Max = TelveTor.Geometry.BoundingBoxUtils.GetSectionBox(view3d).Max, .Enabled = False}

			Dim selectedLevels = MyBid.GetLevels(filter, elementSet)

			Dim elevationBottom As Double



			Dim levels = MyBid.GetElements(doc.Application, GetType(Level))
			Dim revitLevels = From el In levels Select DirectCast(el.Element, Level)
			selectedLevels = selectedLevels.OrderBy(Function(level) level.ProjectElevation)
			' If the selection yields no levels, all levels are used, so the box spans from the
			' lowest level to the highest.
			If selectedLevels.Count = 0 Then selectedLevels = revitLevels.OrderBy(Function(level) level.ProjectElevation)

			elevationBottom = selectedLevels(0).ProjectElevation

			elevationTop = selectedLevels(selectedLevels.Count - 1).ProjectElevation

			' Top becomes the next level above the highest selected one. For example, selected
			' levels at 0 and 10 with others at 20 and 30 give a top of 20. If no level is above,
			' top is 100.
			revitLevels = From level In revitLevels Where level.ProjectElevation > elevationTop Select level
			If revitLevels.Count > 0 Then
				elevationTop = revitLevels.Min(Function(level) level.ProjectElevation)
			Else
				elevationTop = 100
			End If


			' Both bounds move down by 2 internal units.
			elevationBottom -= 2
			elevationTop -= 2



			Dim bb2 As New BoundingBoxXYZ With {.Min = New XYZ(TelveTor.Geometry.BoundingBoxUtils.GetSectionBox(view3d).Min.X, TelveTor.Geometry.BoundingBoxUtils.GetSectionBox(view3d).Min.Y, elevationBottom), .Max = New XYZ(TelveTor.Geometry.BoundingBoxUtils.GetSectionBox(view3d).Max.X, TelveTor.Geometry.BoundingBoxUtils.GetSectionBox(view3d).Max.Y, elevationTop), .Enabled = True}

			TelveTor.Geometry.BoundingBoxUtils.SetSectionBox(view3d, bb)
			TelveTor.Geometry.BoundingBoxUtils.SetSectionBox(view3d, bb2)

			If needCommit Then
				t.Commit()
			Else
				subT.Commit()
			End If

			Try
				doc.Document.Regenerate()
			Catch ex As Exception
			End Try

			Try
				doc.RefreshActiveView()
			Catch ex As Exception
			End Try


		Catch ex As Exception

		Finally
			' Whatever is still started is rolled back, so a failure partway through leaves no
			' change in the document.
			If subT IsNot Nothing Then
				If subT.GetStatus() = TransactionStatus.Started Then subT.RollBack()
				subT.Dispose()
			End If
			If t IsNot Nothing Then
				If t.GetStatus() = TransactionStatus.Started Then t.RollBack()
				t.Dispose()
			End If
		End Try

	End Sub

End Class
