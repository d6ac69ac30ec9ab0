' Captures a form's position, size, first splitter distance and any ISettingsProvider settings,
' and reapplies them to a form later. The Form constructor reads these values, and SetData writes
' them back after moving the window onto the primary screen.
Imports ZenneNia.Extentions.VB.PelreLiaSerialization
Imports System.Windows.Forms

Namespace PelreLiaSerialization
Public Class zaltezaFormData
	Public X as Int32
	Public Y As Int32
	Public Height As Int32
	Public Width As Int32

	Public SplitterDistance As Int32

	Public FormSpecificSettings As SerializableDictionary(Of String, Object)

	Public Sub New()
	End Sub

	Public Sub New(form As Form)
		' When the form is minimized or maximized, RestoreBounds gives its normal-state rectangle,
		' so the maximized size is not stored.
		Dim bounds = If(form.WindowState = FormWindowState.Normal, form.Bounds, form.RestoreBounds)
		X = bounds.X
		Y = bounds.Y
		Height = bounds.Height
		Width = bounds.Width

		Dim splitter = GetSplitter(form)
		If splitter IsNot Nothing Then
			SplitterDistance = splitter.SplitterDistance
		End If		
		Dim formsp As ISettingsProvider = TryCast(form, ISettingsProvider)
		If formsp IsNot Nothing Then
			FormSpecificSettings = formsp.Settings
		End If
	End Sub

	''' <summary>
	''' Scans only the form's direct child controls and returns the first SplitContainer, or Nothing
	''' if there is none.
	''' </summary>
	Private Function GetSplitter(form As Form) As SplitContainer
		For Each ctrl As Control In form.Controls
			If TypeOf ctrl Is SplitContainer Then
				Return DirectCast(ctrl, SplitContainer)
			End If
		Next
		Return Nothing
	End Function

	Public Sub SetData(form As Form)
		If X < 0 Then
			X = 0
		End If

		If Y < 0 Then
			Y = 0
		End If

		Dim screenWidth = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
		Dim screenHeight = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
		' Example: screen width 1920, Width 800 and X 1500 give X 1120; a form wider than the
		' screen is placed at 0.
		If X + Width > screenWidth Then
			X = Math.Max(0, screenWidth - Width)
		End If

		If Y + Height > screenHeight Then
			Y = Math.Max(0, screenHeight - Height)
		End If

		form.Location = New System.Drawing.Point(X, Y)
		form.Size = New System.Drawing.Size(Width, Height)
		Dim splitter = GetSplitter(form)
		' A zero distance, as left when no splitter was captured, is not applied.
		If splitter IsNot Nothing AndAlso SplitterDistance > 0 Then
			splitter.SplitterDistance = SplitterDistance
		End If

		Dim formsp As ISettingsProvider = TryCast(form, ISettingsProvider)
		If formsp IsNot Nothing Then
			formsp.Settings = FormSpecificSettings
		End If

	End Sub
End Class
End Namespace
