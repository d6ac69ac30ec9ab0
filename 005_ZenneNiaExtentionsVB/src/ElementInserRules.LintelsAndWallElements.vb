' Places elements according to insertion rules. Lintels are handed to a beam utility together with
' the related host elements. In-wall elements are routed by their rule settings to wall or
' room-perimeter insertion routines. Two point helpers decide where elements go: one spreads
' points along a curve by count or by spacing, with a justification and a start/end extension; the
' other derives a start and end point around a family instance's location. The extension option is
' read from the shared _ruleParameterSet, the _relatedElements1 table supplies the lintel hosts,
' and lengths read from rules are converted to API units before use.
Imports System.Collections.Generic
Imports System.Linq
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TelveTor.ElementUtils
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports Autodesk.Revit.DB.Structure
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.Calculate.Heating.RadiatorParameters
Imports System.Windows.Forms
Imports TelveTor.DebugUtilities
Imports TelveTor.Geometry
Imports TelveTor.Utilities
Imports Autodesk.Revit.DB.Mechanical
Imports Tallenex.Mui
Imports ZenneNia.UnitUtilities
Imports ZenneNia.Extentions.InsertElements
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports ZenneNia.Extentions.InsertElements.InsertElements.SEExtensionOption

Partial Public Class ElementInserRules
    Inherits Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

    ''' <summary>
    ''' Lintel insertion collects the host elements from the ElementObject column of the
    ''' _relatedElements1 table. It reads the insert type name, level name and room-bounding flag
    ''' from the rule parameters and passes everything to BeamUtils.Insert, which does the
    ''' placement.
    ''' </summary>
    Public Sub InsetElementsLintel(uiApp As UIApplication, oFamilySymbolSet As HashSet(Of FamilySymbol), _
                                   oElementSet As ElementSet, oRuleParameterSet As RuleParameterSet)
        Dim relatedElements As New HashSet(Of Element)
        ' The HashSet drops repeated elements, so a host listed in several rows is passed only
        ' once.
        For Each row As DataRow In _relatedElements1.Rows
            ' A row whose ElementObject cell cannot be read or converted to Element is skipped
            ' silently by the empty Catch, so one bad row does not stop the others.
            Try
                Dim hostWall As Element = row("ElementObject")
                relatedElements.Add(hostWall)
            Catch ex As Exception
            End Try

        Next

        ' These three settings are keyed by built-in parameter ids built from integer literals
        ' rather than by named rule parameters.
        Dim referenceInsertTypeName As String = oRuleParameterSet.GetValueString(CType(-1001705, BuiltInParameter))
        Dim levelName As String = oRuleParameterSet.GetValueString(CType(-1010103, BuiltInParameter))
        Dim roomBounding As Boolean = oRuleParameterSet.GetValueBoolean(CType(-1001205, BuiltInParameter))


        BeamUtils.Insert(uiApp, relatedElements, oFamilySymbolSet, referenceInsertTypeName, levelName, roomBounding)
    End Sub

    ''' <summary>
    ''' Returns points along oCurve between its end parameters, pushed outward by startExtention and
    ''' endExtention. With fixNumber True it spreads a fixed count evenly; otherwise it places
    ''' points distance apart according to _justification. Through ByRef, rest receives the leftover
    ''' length after the last spaced point for Start and Finish, segmentLength receives the spacing
    ''' used, and optSE receives the resolved option. Any exception returns Nothing.
    ''' </summary>
    Private Function GetPointsOnLine_new(ByVal oCurve As Curve, ByVal startExtention As Double, _
                                         ByVal endExtention As Double, ByVal fixNumber As Boolean, _
                                         ByVal number As Integer, ByVal distance As Double, ByVal _justification As ZenneNia.Extentions.InsertElements.InsertElements.Justification, Optional ByRef rest As Double = Nothing, Optional ByRef segmentLength As Double = 0, Optional ByRef optSE As SEExtensionOption = SEExtensionOption.Optional1) As List(Of XYZ)
        Try

            ' Optional1 is the default and means no option was chosen, so the option is read from
            ' the rule parameters. Because optSE is ByRef, the caller's variable is updated as
            ' well.
            If optSE = SEExtensionOption.Optional1 Then
                optSE = GetSEExtensionOption()
            End If
            Dim endPointstart As Double = oCurve.GetEndParameter(0)
            Dim endPointEnd As Double = oCurve.GetEndParameter(1)
            ' The start moves backward and the end forward in curve parameter terms. Evaluate is
            ' called with False, so these are raw parameters and may lie outside the curve's own
            ' bounds.
            Dim Point_Start As Double = endPointstart - startExtention
            Dim Point_End As Double = endPointEnd + endExtention
            ' These extended end points are kept so they can be handed to CorrectEndPoints once
            ' all points are built.
            Dim Start_point As XYZ = oCurve.Evaluate(Point_Start, False)
            Dim End_Point As XYZ = oCurve.Evaluate(Point_End, False)
            If fixNumber Then
                ' For a single fixed element, Start drops the end extension and Finish drops the
                ' start extension. This narrows lineLength and the loop bound for those two cases
                ' only.
                If number = 1 Then
                    If _justification = Justification.Start Then
                        Point_End = endPointEnd
                    ElseIf _justification = Justification.Finish Then
                        Point_Start = endPointstart
                    End If
                End If
            End If
            Dim lineLength As Double = Math.Abs(Point_End - Point_Start)
            Dim pPoint = New List(Of XYZ)
            If fixNumber Then
                ' With number 1 this divides by zero and, for a non-zero length, gives positive
                ' infinity, so the parameter jumps past the bound after the first point and one
                ' point results. Example: length 10 with number 5 gives spacing 2.5 and points at
                ' 0, 2.5, 5, 7.5 and 10.
                segmentLength = lineLength / (number - 1)
                Dim currentParameter As Double = Point_Start
                If number = 1 Then
                    If (_justification = Justification.Centre) Or (_justification = Justification.Middle) Then
                        currentParameter = Point_Start + lineLength / 2
                    ElseIf _justification = Justification.Start Then
                        currentParameter = Point_Start
                        Point_End = endPointEnd
                    ElseIf _justification = Justification.Finish Then
                        ' A Finish single element sits on the extended end, which stays the
                        ' loop bound.
                        currentParameter = Point_End
                    End If
                End If
                Dim p As XYZ
                For i As Integer = 0 To 999
                    ' The 0.001 tolerance keeps the last point at the end even when repeated
                    ' additions leave a small floating-point excess. The loop cap also limits the
                    ' result to at most 1000 points.
                    If currentParameter > Point_End + 0.001 Then Exit For
                    p = oCurve.Evaluate(currentParameter, False)
                    pPoint.Add(p)
                    currentParameter += segmentLength
                Next
                ' The extended end points and the option are passed only after every point has
                ' been placed.
                CorrectEndPoints(pPoint, Start_point, End_Point, optSE)
                Return pPoint
            Else
                ' In distance mode the requested distance is the spacing, and it is also reported
                ' back through segmentLength.
                segmentLength = distance
                Dim midPoint As XYZ = Nothing
                Dim midPointPlus1 As XYZ = Nothing
                ' This is called before the Select, which then branches on _justification.
                CorrectJustification(oCurve, _justification, optSE)
                Select Case _justification
                    Case Justification.Start
                        ' Start walks from the extended start by the spacing. Example with
                        ' parameters 0 to 10 and spacing 3: points go at 0, 3, 6 and 9; then 12
                        ' passes 10.001, and rest becomes the distance from the point at 9 to the
                        ' end.
                        Dim currentParameter As Double = Point_Start
                        For i As Integer = 0 To 999
                            If currentParameter > Point_End + 0.001 Then
                                ' rest is set only when the loop stops on the bound, and it reads
                                ' the last point of the list.
                                rest = pPoint(pPoint.Count - 1).DistanceTo(oCurve.Evaluate(Point_End, False))
                                Exit For
                            End If

                            Dim p As XYZ = oCurve.Evaluate(currentParameter, False)
                            pPoint.Add(p)
                            currentParameter += segmentLength
                        Next

                    Case Justification.Finish
                        ' Finish mirrors Start by walking back from the extended end. The list
                        ' therefore runs from end to start, and rest is measured to the extended
                        ' start.
                        Dim currentParameter As Double = Point_End
                        For i As Integer = 0 To 999
                            If currentParameter < Point_Start - 0.001 Then
                                rest = pPoint(pPoint.Count - 1).DistanceTo(oCurve.Evaluate(Point_Start, False))
                                Exit For
                            End If

                            Dim p As XYZ = oCurve.Evaluate(currentParameter, False)
                            pPoint.Add(p)
                            currentParameter -= segmentLength
                        Next

                    Case Justification.Middle

                        ' Middle fills from the start up to the middle, then from the end back
                        ' toward it. It remembers the innermost point of each half in midPoint and
                        ' midPointPlus1, and the recursive call below replaces this list.
                        Dim middle As Double = Point_Start + lineLength / 2
                        Dim currentParameter As Double = Point_Start
                        For i As Integer = 0 To 999
                            If currentParameter > middle - 0.001 Then Exit For
                            Dim p As XYZ = oCurve.Evaluate(currentParameter, False)
                            pPoint.Add(p)
                            midPoint = p
                            currentParameter += segmentLength
                        Next
                        currentParameter = Point_End
                        For i As Integer = 0 To 999
                            If currentParameter < middle + 0.001 Then Exit For
                            Dim p As XYZ = oCurve.Evaluate(currentParameter, False)
                            pPoint.Add(p)
                            midPointPlus1 = p
                            currentParameter -= segmentLength
                        Next
                    Case Justification.Centre
                        ' Centre places one point at the middle and steps outward in both
                        ' directions. The forward points come first, then the backward ones
                        ' starting one spacing before the middle, so the list is not in curve
                        ' order.
                        Dim middle As Double = Point_Start + lineLength / 2
                        Dim currentParameter As Double = middle
                        For i As Integer = 0 To 999
                            If currentParameter > Point_End + 0.001 Then Exit For
                            Dim p As XYZ = oCurve.Evaluate(currentParameter, False)
                            pPoint.Add(p)
                            currentParameter += segmentLength
                        Next
                        currentParameter = middle - segmentLength
                        For i As Integer = 0 To 999
                            If currentParameter < Point_Start - 0.001 Then Exit For
                            Dim p As XYZ = oCurve.Evaluate(currentParameter, False)
                            pPoint.Add(p)
                            currentParameter -= segmentLength
                        Next
                End Select
                ' Middle is turned into an even fixed-count layout: the number of points found,
                ' plus one when the two innermost points are more than distance apart, is
                ' re-spread with Start. Example with 0 to 10 and distance 3: the halves give 0, 3
                ' and 10, 7; the gap from 3 to 7 is 4, so 5 points are spread at spacing 2.5.
                If _justification = Justification.Middle Then
                    If fixNumber = False Then
                        Dim iiitem As Integer = pPoint.Count
                        If midPoint.DistanceTo(midPointPlus1) > distance Then
                            iiitem = pPoint.Count + 1
                        End If
                        ' Passing True for fixNumber sends this call into the fixed-count branch,
                        ' so it does not return to this recursion. optSE carries the option that
                        ' has already been resolved.
                        Return Me.GetPointsOnLine_new(oCurve, startExtention, endExtention, True, iiitem, distance, Justification.Start, (rest = 0), segmentLength, optSE)
                    End If


                End If
                CorrectEndPoints(pPoint, Start_point, End_Point, optSE)
                Return pPoint
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the SEExtensionOption rule parameter from the shared _ruleParameterSet and converts
    ''' its string value to the enum. External is returned when the parameter is missing or the
    ''' conversion throws.
    ''' </summary>
    Private Function GetSEExtensionOption() As SEExtensionOption
        Try
            Dim propRuleParameter As RuleParameter = _ruleParameterSet.GetRuleParameter("SEExtensionOption")
            If Not propRuleParameter Is Nothing Then

                Dim r As SEExtensionOption = propRuleParameter.ValueString
                Return r
            End If
        Catch ex As Exception
        End Try
        Return SEExtensionOption.External
    End Function

    ''' <summary>
    ''' Reads the in-wall layout settings and converts the lengths to API units. It then parses the
    ''' stored enum integers and dispatches to the wall or room-perimeter routine, based on the host
    ''' type and the combination of distribution and layout settings. Any combination not matched
    ''' below inserts nothing.
    ''' </summary>
    Private Sub InsetElementsElementsInWall(ByVal uiApp As UIApplication, ByVal oRuleParameterSet As RuleParameterSet, ByVal oFamilySymbol As FamilySymbol, _
                                            ByVal oElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData, _
                                            ByVal oRulesConfigurationItem As RulesConfigurationItem)
        Dim elevation As Double = oRuleParameterSet.GetValueDouble("Elevation", 0.0#)
        Dim horizontalOffset As Double = oRuleParameterSet.GetValueDouble("Offset", 0.0#)
        Dim vSEExtension As Double = oRuleParameterSet.GetValueDouble("SEExtension", 0.0#)
        Dim strDistributionBy As String = oRuleParameterSet.GetValueString("DistributionBy")
        Dim strDistributionOn As String = oRuleParameterSet.GetValueString("DistributionOn")
        Dim strLayoutDirection As String = oRuleParameterSet.GetValueString("LayoutDirection")
        Dim strLayoutRule As String = oRuleParameterSet.GetValueString("LayoutRule")
        Dim strLayoutRuleValue As String = oRuleParameterSet.GetValueString("LayoutRuleValue")
        Dim strJustification As String = oRuleParameterSet.GetValueString("Justification")
        Dim strGroup As String = oRuleParameterSet.GetValueBoolean("Group")
        Dim dElevation As Double
        Dim dhorizontalOffset As Double
        Dim dSEExtension As Double
        ' Elevation, offset and start/end extension are each converted as lengths against the
        ' active document.
        dElevation = MyUnit.CovertToAPI(elevation, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        dhorizontalOffset = MyUnit.CovertToAPI(horizontalOffset, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        dSEExtension = MyUnit.CovertToAPI(vSEExtension, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        ' Enum settings are stored as integer strings. A missing or non-numeric value makes CInt
        ' throw, and this method does not catch it.
        Dim oDistributionBy As DistributionBy = CType(CInt(strDistributionBy), DistributionBy)
        Dim oDistributionOn As DistributionOn = CType(CInt(strDistributionOn), DistributionOn)
        Dim oLayoutRule As LayoutRule = CType(CInt(strLayoutRule), LayoutRule)
        Dim oLayoutDirection As LayoutDirection = CType(CInt(strLayoutDirection), LayoutDirection)
        Dim LayoutDirection_Justification As ZenneNia.Extentions.InsertElements.InsertElements.Justification = CType(CInt(strJustification), ZenneNia.Extentions.InsertElements.InsertElements.Justification)
        Dim distance As Double = 0
        Dim count As Integer = 0
        ' Only one of distance or count is filled, depending on the layout rule, and the other
        ' stays 0. With any other rule, both stay 0.
        If oLayoutRule = LayoutRule.SegmentLength Then
            Dim distanceValue As Double = CDbl(strLayoutRuleValue)
            distance = MyUnit.CovertToAPI(distanceValue, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        ElseIf oLayoutRule = LayoutRule.NumberOfElement Then
            count = CInt(strLayoutRuleValue)
        End If
        ' Wall and Element hosts share the same three cases. ReferenceInView and Room differ only
        ' in expecting RoomPerimeter for the single-element case, and Line has no room-perimeter
        ' case.
        Select Case oRulesConfigurationItem.InsertFamilyType

            Case HostType.Wall
                ' The single-element case requires count to be exactly 1. It calls the shorter
                ' form, passing the layout direction followed by four Nothing arguments.
                If oDistributionBy = DistributionBy.Numbers And oDistributionOn = DistributionOn.RoomWalls And oLayoutRule = LayoutRule.NumberOfElement And count = 1 Then
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutDirection, Nothing, Nothing, Nothing, Nothing)
                ElseIf oDistributionBy = DistributionBy.Distance And oDistributionOn = DistributionOn.WallAndSEofElements Then
                    ' Distance layout over walls and element start/end points passes the layout
                    ' rule, the count and the converted distance.
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutRule, count, distance, oLayoutDirection)
                ElseIf oDistributionBy = DistributionBy.NumberOfElementInEveryPartOF And oDistributionOn = DistributionOn.RoomPerimeter And oLayoutRule = LayoutRule.SegmentLength Then
                    ' Room-perimeter layout by segment length goes to the perimeter routine with
                    ' the same argument list.
                    InsetElements2WallByRoomPerimeter(uiApp, oElementSet, oFamilySymbol, _
                                            dSEExtension, dElevation, dhorizontalOffset, _
                                            LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                            oLayoutRule, count, distance, oLayoutDirection)
                End If
            Case HostType.Element
                If oDistributionBy = DistributionBy.Numbers And oDistributionOn = DistributionOn.RoomWalls And _
                   oLayoutRule = LayoutRule.NumberOfElement And count = 1 Then
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutDirection, Nothing, Nothing, Nothing, Nothing)

                ElseIf oDistributionBy = DistributionBy.Distance And oDistributionOn = DistributionOn.WallAndSEofElements Then
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutRule, count, distance, oLayoutDirection)
                ElseIf oDistributionBy = DistributionBy.NumberOfElementInEveryPartOF And oDistributionOn = DistributionOn.RoomPerimeter And oLayoutRule = LayoutRule.SegmentLength Then
                    InsetElements2WallByRoomPerimeter(uiApp, oElementSet, oFamilySymbol, _
                                            dSEExtension, dElevation, dhorizontalOffset, _
                                            LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                            oLayoutRule, count, distance, oLayoutDirection)
                End If
            Case HostType.ReferenceInView
                ' Unlike Wall and Element hosts, the single-element case here expects the
                ' RoomPerimeter distribution.
                If oDistributionBy = DistributionBy.Numbers And oDistributionOn = DistributionOn.RoomPerimeter And _
                   oLayoutRule = LayoutRule.NumberOfElement And count = 1 Then

                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutDirection, Nothing, Nothing, Nothing, Nothing)

                ElseIf oDistributionBy = DistributionBy.Distance And oDistributionOn = DistributionOn.WallAndSEofElements Then
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutRule, count, distance, oLayoutDirection)
                ElseIf oDistributionBy = DistributionBy.NumberOfElementInEveryPartOF And oDistributionOn = DistributionOn.RoomPerimeter And oLayoutRule = LayoutRule.SegmentLength Then
                    InsetElements2WallByRoomPerimeter(uiApp, oElementSet, oFamilySymbol, _
                                           dSEExtension, dElevation, dhorizontalOffset, _
                                           LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                           oLayoutRule, count, distance, oLayoutDirection)
                End If

            Case HostType.Room
                If oDistributionBy = DistributionBy.Numbers And oDistributionOn = DistributionOn.RoomPerimeter And _
                   oLayoutRule = LayoutRule.NumberOfElement And count = 1 Then
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutDirection, Nothing, Nothing, Nothing, Nothing)
                ElseIf oDistributionBy = DistributionBy.Distance And oDistributionOn = DistributionOn.WallAndSEofElements Then
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutRule, count, distance, oLayoutDirection)
                ElseIf oDistributionBy = DistributionBy.NumberOfElementInEveryPartOF And oDistributionOn = DistributionOn.RoomPerimeter And oLayoutRule = LayoutRule.SegmentLength Then
                    InsetElements2WallByRoomPerimeter(uiApp, oElementSet, oFamilySymbol, _
                                           dSEExtension, dElevation, dhorizontalOffset, _
                                           LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                           oLayoutRule, count, distance, oLayoutDirection)
                End If
            ' Line hosts support only the single-element and distance cases.
            Case HostType.Line
                If oDistributionBy = DistributionBy.Numbers _
                   And oDistributionOn = DistributionOn.RoomPerimeter _
                   And oLayoutRule = LayoutRule.NumberOfElement And count = 1 Then
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutDirection, Nothing, Nothing, Nothing, Nothing)
                ElseIf oDistributionBy = DistributionBy.Distance And oDistributionOn = DistributionOn.WallAndSEofElements Then
                    InsetElements2Wall(uiApp, oElementSet, oFamilySymbol, _
                                       dSEExtension, dElevation, dhorizontalOffset, _
                                       LayoutDirection_Justification, oRulesConfigurationItem.InsertFamilyType, _
                                       oLayoutRule, count, distance, oLayoutDirection)
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Sets two points on either side of relatedFamilyInstance's location along oLine's direction,
    ''' each half the width plus horizontalOffset away. The start is chosen by justification, and
    ''' the end lies one full span further in the layout direction. Both ByRef results become
    ''' Nothing on any exception.
    ''' </summary>
    Private Sub GetStartEndPoints(ByVal uiApp As UIApplication, ByVal _justification As ZenneNia.Extentions.InsertElements.InsertElements.Justification, ByVal _layoutDirection As LayoutDirection, _
                         ByVal relatedFamilyInstance As FamilyInstance, ByVal oLine As Line, ByVal horizontalOffset As Double, _
                         ByRef pointStart As XYZ, ByRef pointEnd As XYZ)
        Try
            Dim centerWall As XYZ = LocationUtils.GetLocationPointPoint(relatedFamilyInstance)
            Dim currentJustification As ZenneNia.Extentions.InsertElements.InsertElements.Justification = _justification
            Dim wallHeight As Double = 0
            Dim wallWidth As Double = 0
            ' Fills wallWidth and wallHeight by reference, and only the width is used below.
            ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses.RoomWalls.GetWidthAndHeight(relatedFamilyInstance, wallWidth, wallHeight)
            Dim sideDirectionWall As XYZ = Nothing
            Dim directionWallFacingToRoom As XYZ = Nothing
            Dim directionWallFacingOutRoom As XYZ = Nothing
            Dim p1 As XYZ = Nothing
            Dim p2 As XYZ = Nothing

            p1 = New XYZ(CurveUtils.GetEndPoint(oLine, 0).X, CurveUtils.GetEndPoint(oLine, 0).Y, _
                          CurveUtils.GetEndPoint(oLine, 0).Z)
            p2 = New XYZ(CurveUtils.GetEndPoint(oLine, 1).X, CurveUtils.GetEndPoint(oLine, 1).Y, _
                         CurveUtils.GetEndPoint(oLine, 1).Z)
            ' This is the unit direction of oLine from its first end point to its second. The
            ' to-room and out-of-room directions are this vector and its reverse, so both side
            ' points lie along the line, not across it.
            sideDirectionWall = (p2 - p1).Normalize
            directionWallFacingToRoom = sideDirectionWall
            directionWallFacingOutRoom = sideDirectionWall * (-1)
            ' Example: a location at the origin, oLine along +X, width 0.5 and offset 0.25 put the
            ' two points at (0.5, 0, 0) and (-0.5, 0, 0).
            Dim pointFacingToRoom As XYZ = centerWall + directionWallFacingToRoom * (wallWidth / 2 + horizontalOffset)
            Dim pointFacingOutRoom As XYZ = centerWall + directionWallFacingOutRoom * (wallWidth / 2 + horizontalOffset)
            ' When half the width plus the offset is about zero, the two points coincide and no
            ' side can be told apart, so Centre is forced.
            If Math.Abs(pointFacingToRoom.DistanceTo(pointFacingOutRoom)) < 0.001 Then
                currentJustification = ZenneNia.Extentions.InsertElements.InsertElements.Justification.Centre
            End If
            Dim pointStartOnRoom As XYZ = New XYZ(pointFacingToRoom.X, pointFacingToRoom.Y, pointFacingToRoom.Z)
            Dim pointStartOutRoom As XYZ = New XYZ(pointFacingOutRoom.X, pointFacingOutRoom.Y, pointFacingOutRoom.Z)
            ' The span is 2 × |width/2 + offset|, which is 1.0 in the example, and it becomes the
            ' distance from start to end.
            Dim SquareHeight As Double = pointStartOnRoom.DistanceTo(pointStartOutRoom)
            Select Case currentJustification
                Case Justification.Start, Justification.Middle
                    pointStart = pointStartOnRoom
                Case Justification.Finish
                    pointStart = pointStartOutRoom
                Case Justification.Centre
                    ' In the coincident case the point is taken directly, so no line is built
                    ' between two equal points. Otherwise the midpoint of the two side points is
                    ' the location point itself.
                    If Math.Abs(pointStartOnRoom.DistanceTo(pointStartOutRoom)) < 0.001 Then
                        pointStart = pointStartOnRoom
                    Else
                        Dim line_Wall As Line = LineUtils.NewLineBound(pointStartOnRoom, pointStartOutRoom)
                        pointStart = CurveUtils.GetMiddlePointOfCurve(line_Wall)
                    End If
            End Select
            ' Any direction other than Left keeps oLine's direction. In the example with Start,
            ' the start is (0.5, 0, 0) and the end is (1.5, 0, 0), or (-0.5, 0, 0) for Left.
            If _layoutDirection = LayoutDirection.Left Then
                sideDirectionWall = sideDirectionWall * (-1)
            End If
            pointEnd = pointStart + sideDirectionWall * SquareHeight
        Catch ex As Exception
            ' Callers must check for Nothing, because a failure to read the location, size or line
            ' leaves no points.
            pointStart = Nothing
            pointEnd = Nothing
        End Try

    End Sub

End Class
