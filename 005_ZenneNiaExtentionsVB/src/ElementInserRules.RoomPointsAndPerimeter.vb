' Places family instances relative to the related elements held in the shared _relatedElements1
' table. Instances go either at each element's location point or around the boundary of the room
' tied to a host instance. The point paths read the "Elevation" rule parameter once and convert it
' with MyUnit.CovertToAPI into API length units. They then work row by row and swallow per-row
' exceptions, so one bad element does not stop the rest. After a placement, ParameterChanger
' copies values from the related element to the new instance and _relatedElementsParametersChanged
' is set. The perimeter path rotates the room's boundary segments so the host wall's segment comes
' first, then hands each segment to InsetElements2RoomLine.
#Region "Namespaces"
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.ApplicationServices
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports TelveTor.DebugUtilities
Imports TelveTor.Utilities
Imports TelveTor.ElementUtils
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementExtentions.StorageClasses
Imports TelveTor.MepUtils
Imports Tallenex.Mui
Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Common.Controls
Imports ZenneNia.Extentions.Common.Serializations
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports ZenneNia.Extentions.InsertElements
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports TelveTor.Geometry
Imports ZenneNia.UnitUtilities
#End Region

Partial Public Class ElementInserRules
    Inherits ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

    ''' <summary>
    ''' Places one instance per related element that has a point location; rows from a document
    ''' other than the active one, elements with no location, and elements with any other location
    ''' kind are skipped.
    ''' </summary>
    Public Sub InsetElementsRoomLocationPoint_new(ByVal uiApp As UIApplication, ByVal oFamilySymbol As FamilySymbol, ByVal oElementSet As InsertedElementData, ByVal oHostType As String, ByVal oRuleParameterSet As RuleParameters.RuleParameterSet)
        Dim oParameterChanger As New ParameterChanger(_relatedElements1)
        Dim elevationMM As Double = oRuleParameterSet.GetValueDouble("Elevation", 0)
        Dim elevation As Double = MyUnit.CovertToAPI(elevationMM, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        For Each oRow As DataRow In _relatedElements1.Rows
            ' Any exception inside a row is swallowed so the remaining rows are still processed.
            Try
                Dim relatedElement As Element = oRow("ElementObject")

                If Not DocumentUtils.IsActiveUIDocument(_uiApp, relatedElement.Document) Then
                    Continue For
                End If

                If relatedElement.Location Is Nothing Then Continue For
                Dim elementLocation As Location = relatedElement.Location

                If TypeOf elementLocation Is LocationPoint Then
                    Dim newElement As FamilyInstance = InsetElementsRoomLocationPoint(uiApp, relatedElement, oFamilySymbol, oElementSet, oHostType, elevation)
                    ' Parameters are copied only when placement returned an instance; the field is
                    ' set True here and never reset in this method.
                    If oParameterChanger IsNot Nothing AndAlso newElement IsNot Nothing Then
                        oParameterChanger.Change(relatedElement, newElement, True)
                        _relatedElementsParametersChanged = True
                    End If
                Else
                    Continue For
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Same row filtering and placement as InsetElementsRoomLocationPoint_new, but the document is
    ''' regenerated before the parameter transfer so the new instance is up to date when
    ''' ParameterChanger runs.
    ''' </summary>
    Public Sub InsetElementsLocationPointWithRelatedParameters_new(ByVal uiApp As UIApplication, ByVal oFamilySymbol As FamilySymbol, ByVal oElementSet As InsertedElementData, ByVal oHostType As String, ByVal oRuleParameterSet As RuleParameters.RuleParameterSet)
        Dim elevationMM As Double = oRuleParameterSet.GetValueDouble("Elevation", 0)
        Dim elevation As Double = MyUnit.CovertToAPI(elevationMM, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        Dim oParameterChanger As New ParameterChanger(_relatedElements1)
        For Each oRow As DataRow In _relatedElements1.Rows
            Try
                Dim relatedElement As Element = oRow("ElementObject")

                If Not DocumentUtils.IsActiveUIDocument(_uiApp, relatedElement.Document) Then
                    Continue For
                End If

                If relatedElement.Location Is Nothing Then Continue For
                Dim elementLocation As Location = relatedElement.Location

                If TypeOf elementLocation Is LocationPoint Then
                    Dim newElement As FamilyInstance = InsetElementsRoomLocationPoint(uiApp, relatedElement, oFamilySymbol, oElementSet, oHostType, elevation)
                    ' A failed regeneration is ignored on its own so the parameter copy below
                    ' still runs.
                    Try
                        uiApp.ActiveUIDocument.Document.Regenerate()
                    Catch ex As Exception

                    End Try
                    oParameterChanger.Change(relatedElement, newElement, True)
                    _relatedElementsParametersChanged = True
                Else
                    Continue For
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Turns a hosted instance to face into the given room by sampling a point delta behind it,
    ''' opposite its facing direction; if that point lies in the room the instance was facing away
    ''' and is flipped. Example: location (10,5,0), facing (1,0,0), delta 0.5 gives check point
    ''' (9.5,5,0).
    ''' </summary>
    Private Sub FlipIfNeeded(ByVal hostInstance As FamilyInstance, room As SpatialElement, delta As Double)
        Dim LocPoint As XYZ = LocationUtils.GetLocationPointPoint(hostInstance)
        Dim checkPoint As XYZ = LocPoint + hostInstance.FacingOrientation * delta * -1

        ' The lookup uses the instance's own phase so rooms from other phases are not matched.
        Dim instancePhase As Phase = PhaseUtils.GetPhase(hostInstance)


        Dim roomAtPoint As SpatialElement = SpatialElementUtils.GetSpatialElementAtPoint(hostInstance.Document, instancePhase, checkPoint, False)
        ' No spatial element at the point, e.g. outside any room, leaves the orientation
        ' unchanged.
        If roomAtPoint Is Nothing Then
            Exit Sub
        End If
        ' Rooms are compared by UniqueId rather than by object reference.
        If roomAtPoint.UniqueId = room.UniqueId Then
            hostInstance.flipFacing()
        End If
    End Sub

    ''' <summary>
    ''' Runs the split placement into a separate, empty result set, then appends each
    ''' related/inserted pair to the caller's set; a pair that fails to add is dropped without
    ''' stopping the rest.
    ''' </summary>
    Private Sub InsetElementsLineWithSplit(ByVal uiApp As UIApplication, ByVal oRuleParameterSet As RuleParameters.RuleParameterSet, ByVal oFamilySymbol As FamilySymbol, ByVal oElementSet As InsertedElementData)

        Dim splitSet As New InsertedElementData
        InsetElementsSplit(uiApp, oRuleParameterSet, oFamilySymbol, splitSet)
        If splitSet IsNot Nothing AndAlso splitSet.Items IsNot Nothing AndAlso splitSet.Items.Count > 0 Then
            For Each oElementSetItem As InsertedElementDataItem In splitSet.Items
                Try
                    oElementSet.AddItem(oElementSetItem.RelatedElement, oElementSetItem.InsertedElement)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each host instance row, finds its room, walks that room's boundary starting at the host
    ''' wall's segment, and places instances along the segments through InsetElements2RoomLine; rows
    ''' lacking a host, point, room, host wall or matching segment are skipped.
    ''' </summary>
    Private Sub InsetElements2WallByRoomPerimeter(ByVal uiApp As UIApplication, ByVal oElementSet As InsertedElementData, ByVal oFamilySymbol As FamilySymbol, ByVal HorizontalOffset As Double, ByVal elevation As Double, ByVal offset As Double, _
                                                     ByVal _justification As Justification, ByVal hostKind As HostType, _
                                                   ByVal _layoutRule As LayoutRule, ByVal number As Integer, ByVal distance As Double, ByVal _layoutDirection As LayoutDirection)
        Dim oParameterChanger As New ParameterChanger(_relatedElements1)

        Dim bCurvesForDeleteExists As Boolean = False

        Dim relatedElements As List(Of DataRow) = Nothing


        Try


            ' The family symbol must belong to the active document; otherwise a message is shown
            ' and nothing is placed.
            If DocumentUtils.IsActiveUIDocument(uiApp, oFamilySymbol.Document) = False Then
                UtilitiesVB.ShowMessage("message100")
                Exit Sub
            End If

            ' A Nothing row list, or any failure while preparing, ends the method before any
            ' placement.
            relatedElements = GetRows()
            If relatedElements Is Nothing Then
                Exit Sub
            End If

        Catch ex As Exception
            Exit Sub
        End Try

        For i As Integer = 0 To relatedElements.Count - 1

            Try
                Dim oRow As DataRow = relatedElements(i)


                Dim HostElement As FamilyInstance = GetElement(uiApp, oRow, False)

                If HostElement Is Nothing Then
                    Continue For
                End If
                Dim hostPoint As XYZ = LocationUtils.GetLocationPointPoint(HostElement)

                If hostPoint Is Nothing Then
                    Continue For
                End If
                Dim oElementInfo As ElementInfoCS
                oElementInfo = New ElementInfoCS(HostElement, True)

                If oElementInfo Is Nothing Then
                    Continue For
                End If

                ' The same ElementInfoCS supplies both the room and the host wall used below.
                Dim Room As SpatialElement = ElementInfoCS.GetSpatialElement(oElementInfo, False)
                Dim RoomPoint As XYZ = LocationUtils.GetLocationPointPoint(Room)

                If RoomPoint Is Nothing Then
                    Continue For
                End If

                If oElementInfo.HostElement Is Nothing Then
                    Continue For
                End If

                Dim Main As Wall = oElementInfo.HostElement

                Dim segments As List(Of BoundarySegment) = RoomData.HellperClasses.RoomWalls.GetBoundarySegments(Room)

                Dim countAll As Integer = segments.Count

                Dim beginPositionn As Integer = -1

                ' Finds the first boundary segment whose element is the host wall; if the wall
                ' does not bound this room, the row is skipped.
                For ii As Integer = 0 To segments.Count - 1

                    If segments(ii).Element.UniqueId = Main.UniqueId Then
                        beginPositionn = ii
                        Exit For
                    End If
                Next
                If beginPositionn < 0 Then
                    Continue For
                End If


                ' Rotates the segment list so it starts at the host wall's segment and holds every
                ' segment once, walking indices upward, or downward for ByCounterclockwise.
                Dim segmentsSorted As List(Of BoundarySegment) = New List(Of BoundarySegment)

                Dim firstIndex As Integer = 0
                Dim lastIndex As Integer = segments.Count - 1
                Dim stepValue As Integer = 1
                Dim positiveDirection As Integer = 1
                If _layoutDirection = LayoutDirection.ByCounterclockwise Then
                    positiveDirection = -1
                End If

                For ix As Integer = firstIndex To lastIndex Step stepValue
                    Dim positionGlobal As Integer = beginPositionn + ix * positiveDirection

                    ' Wrap-around example with 5 segments: start 3 ascending at ix=2 gives 5,
                    ' remapped to 3-5+2=0; start 1 descending at ix=2 gives -1, remapped to
                    ' 5+1-2=4.
                    If positionGlobal >= countAll Then
                        positionGlobal = beginPositionn - countAll + ix
                    ElseIf positionGlobal < 0 Then
                        positionGlobal = countAll + beginPositionn - ix
                    End If

                    segmentsSorted.Add(segments(positionGlobal))
                Next

                If segmentsSorted.Count = 0 Then
                    Continue For
                End If

                Dim firstSegment As Integer = 0
                Dim lastSegment As Integer = segmentsSorted.Count - 1

                Dim Curve As Autodesk.Revit.DB.Curve = segmentsSorted(0).Curve

                ' Only a straight host segment is handled; for any other curve the row places
                ' nothing.
                If TypeOf Curve Is Line Then


                    Dim startPoint As XYZ = Nothing
                    Dim endPoint As XYZ = Nothing

                    ' GetStartEndPoints fills startPoint and endPoint by reference from
                    ' justification, direction and horizontal offset; only the start point is used
                    ' afterwards.
                    GetStartEndPoints(uiApp, _justification, _layoutDirection, HostElement, Curve, HorizontalOffset, startPoint, endPoint)

                    If startPoint Is Nothing Then Continue For


                    hostPoint = startPoint

                    ' The start point is projected onto the host segment so offsets are measured
                    ' along that segment.
                    Dim projectedLocationPoint As XYZ = ProjectionUtils.GetPointProjected(Curve, hostPoint)

                    ' Offsets are negative distances from a segment end to the projected point.
                    ' For a segment from (0,0,0) to (10,0,0) with projection at (4,0,0): the
                    ' ascending order uses start -4, end 0 and Left, while ByCounterclockwise uses
                    ' start 0, end -6 and Right.
                    Dim offsetFromStartLocationPoint As Double = CurveUtils.GetEndPoint(Curve, 0).DistanceTo(projectedLocationPoint) * -1
                    Dim offsetFromEndLocationPoint As Double = 0
                    Dim newJustification As Justification = Justification.Left
                    If _layoutDirection = LayoutDirection.ByCounterclockwise Then

                        offsetFromStartLocationPoint = 0
                        offsetFromEndLocationPoint = CurveUtils.GetEndPoint(Curve, 1).DistanceTo(projectedLocationPoint) * -1
                        newJustification = Justification.Right
                    End If

                    ' Every segment, including the host segment at index 0, receives the same
                    ' offsets; a failing segment is skipped without stopping the others.
                    For ixc As Integer = firstSegment To lastSegment

                        Try
                            InsetElements2RoomLine(uiApp, oElementSet, segmentsSorted(ixc), offsetFromStartLocationPoint, offsetFromEndLocationPoint, distance, elevation, offset, newJustification, _layoutDirection, hostKind, oFamilySymbol, Room, HostElement, oParameterChanger)
                        Catch ex As Exception
                        End Try

                    Next

                    ' The host segment is then placed once more with both offsets set; in the
                    ' example above both directions end with start -4 and end -6.
                    If _layoutDirection = LayoutDirection.ByClockwise Then

                        offsetFromEndLocationPoint = CurveUtils.GetEndPoint(Curve, 1).DistanceTo(projectedLocationPoint) * -1
                    ElseIf _layoutDirection = LayoutDirection.ByCounterclockwise Then
                        offsetFromStartLocationPoint = CurveUtils.GetEndPoint(Curve, 0).DistanceTo(projectedLocationPoint) * -1
                    End If

                    ' Unlike the loop calls, an exception here falls to the row's outer handler.
                    InsetElements2RoomLine(uiApp, oElementSet, segmentsSorted(0), offsetFromStartLocationPoint, offsetFromEndLocationPoint, distance, elevation, offset, newJustification, _layoutDirection, hostKind, oFamilySymbol, Room, HostElement, oParameterChanger)


                End If

            Catch ex As Exception

            End Try

        Next
    End Sub


    ''' <summary>
    ''' Replaces the "Elevation" parameter's double value with its string value, parsed by CDbl
    ''' under the current culture and converted from the document's length display units into API
    ''' units. A missing parameter or an unparsable string leaves the set unchanged.
    ''' </summary>
    Private Sub SetValueDouble(ByRef oRuleParameterSet As Common.Serializations.RuleParameters.RuleParameterSet)
        ' Display units come from the document held in the _uiApp field, not from an argument.
        Dim _displayUnitType As DisplayUnitType = _uiApp.ActiveUIDocument.Document.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits

        Try
            Dim oRuleParameter As RuleParameters.RuleParameter = oRuleParameterSet.GetRuleParameter("Elevation")
            oRuleParameter.ValueDouble = MyUnit.CovertToAPI(CDbl(oRuleParameter.ValueString), _displayUnitType)
        Catch ex As Exception
        End Try

    End Sub
End Class
