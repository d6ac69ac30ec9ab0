' Places new family instances along room-boundary walls, next to existing wall-hosted family
' instances returned by GetRows. For each source instance it finds the host wall, the room or
' space, and the boundary segment of that room lying on the wall. It builds a base line along that
' segment around the instance and splits it into insertion points. At each point it places the
' chosen symbol with the helper that matches the host type. SetParameterChanger then copies phase,
' offset and parameters from the source instance and records the new element. Errors are swallowed
' per row and per point, so one failure only skips its own placements.
#Region "Imports"

Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

Imports ZenneNia.Extentions
Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Common.Controls
Imports ZenneNia.Extentions.Common.Controls.RoomData
Imports ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
Imports ZenneNia.Extentions.InsertElements
Imports ZenneNia.Extentions.InsertElements.ByCategory


Imports TelveTor

Imports TelveTor.DebugUtilities
Imports TelveTor.Utilities
Imports TelveTor.ElementUtils
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementExtentions.StorageClasses
Imports TelveTor.Geometry
Imports TelveTor.MepUtils

Imports Tallenex.Gui
Imports AcMui = Tallenex.Mui


Imports ZenneNia.UnitUtilities


Imports ZenneNia.Extentions.InsertElements.InsertElements

#End Region


Partial Public Class ElementInserRules
    Inherits Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

#Region "Insert Elements"


#Region "Insert Elements  - Walls"

    ''' <summary>
    ''' Runs once per rule application; oElementSet collects every created instance paired with its
    ''' source, and the layout arguments (justification, rule, number, distance, direction) shape
    ''' the points generated for each source row.
    ''' </summary>
    Private Sub InsetElements2Wall(ByVal uiApp As UIApplication, ByRef oElementSet As InsertedElementData, ByVal oFamilySymbol As FamilySymbol, _
                         ByVal HorizontalOffset As Double, ByVal elevation As Double, ByVal offset As Double, _
                     ByVal _justification As Justification,
                     ByVal hostType As ByCategory.RulesConfiguration.HostType,
                     ByVal _layoutRule As ByCategory.RulesConfiguration.LayoutRule,
                      ByVal number As Integer,
                       ByVal distance As Double,
                       ByVal _layoutDirection As ByCategory.RulesConfiguration.LayoutDirection)

        Dim relatedElements As List(Of DataRow) = Nothing
        Dim oParameterChanger As New ParameterChanger(_relatedElements1)

        Dim zVector As New XYZ(0, 0, 1)

        Dim direction As Double = 1
        If _layoutDirection = ByCategory.RulesConfiguration.LayoutDirection.Up Then direction = -1

        Try


            ' Placement is refused when the symbol's document is not the active UI document,
            ' because the insert helpers work through uiApp.
            If Not DocumentUtils.IsActiveUIDocument(uiApp, oFamilySymbol.Document) Then
                UtilitiesVB.ShowMessage("message100")
                Return
            End If
            ' A Nothing row list, or any exception while reading it, ends the whole method before
            ' anything is placed.
            relatedElements = GetRows()
            If relatedElements Is Nothing Then Exit Sub

        Catch ex As Exception
            Exit Sub
        End Try

        For i = 0 To relatedElements.Count - 1
            Try
                Dim row As DataRow = relatedElements(i)
                Dim oElement As Element = GetElement(uiApp, row, False)
                If oElement Is Nothing Then Continue For
                ' CType throws for an element that is not a FamilyInstance; the per-row Catch then
                ' skips only that row.
                Dim oFamilyInstance As FamilyInstance = CType(oElement, FamilyInstance)
                If (oFamilyInstance Is Nothing OrElse oFamilyInstance.Location Is Nothing) Then Continue For
                Dim eeInfoCS As New ElementInfoCS(oFamilyInstance, True)
                If eeInfoCS Is Nothing Then Continue For
                ' Both a level and a host are required; CType on the next line throws when the
                ' host is not a Wall, which also skips the row.
                If eeInfoCS.LevelObject Is Nothing Or eeInfoCS.HostElement Is Nothing Then Continue For
                Dim oRelatedWall As Wall = CType(eeInfoCS.HostElement, Wall)

                Dim oLocationPoint As XYZ = LocationUtils.GetLocationPointPoint(oFamilyInstance)

                Dim oSpatialElement As SpatialElement =
                    ElementInfoCS.GetSpatialElement(eeInfoCS, False)
                If oSpatialElement Is Nothing Then Continue For
                Dim oSpatialElementPoint As XYZ =
                  LocationUtils.GetLocationPointPoint(oSpatialElement)
                Dim tmpFamilyInstance As FamilyInstance = Nothing

                Dim oPointInWall As XYZ = oLocationPoint +
                        (oFamilyInstance.FacingOrientation.Normalize _
                                                  * (oRelatedWall.Width + 0.1))


                ' Keeps the instance's plan position but drops it to the room's Z, so later
                ' distances are measured at the height of the room's location point.
                Dim oWallLocationPointProjected As New XYZ(oLocationPoint.X,
                              oLocationPoint.Y, CType(oSpatialElement.Location, LocationPoint).Point.Z)


                Dim oSpWallBoundary As Line = Nothing

                ' Only boundary segments of this room that belong to the related wall are
                ' returned; the row is skipped when there are none.
                Dim orderedSpWallBoundaries As List(Of Curve) =
                    RoomWalls.GetBoundaryCurves(oSpatialElement, oRelatedWall)

                '_______________________________________________________
                'Взять все стены граничные внутрь которых смотрит отметка

                If orderedSpWallBoundaries Is Nothing Then Continue For
                If orderedSpWallBoundaries.Count = 0 Then Continue For

                For Each oBoundaryCurve As Curve In orderedSpWallBoundaries
                    ' Any non-line boundary segment, such as an arc, throws here and abandons the
                    ' whole row.
                    Dim oBoundaryLine As Line = CType(oBoundaryCurve, Line)
                    Dim projcetionPoint As XYZ =
                        ProjectionUtils.GetPointProjected(oBoundaryLine, oLocationPoint)

                    Dim dist As Double = oWallLocationPointProjected.DistanceTo(projcetionPoint)

                    ' The first segment whose projected point lies closer than the wall width is
                    ' taken, so for a wall with several qualifying segments the list order
                    ' decides.
                    If dist < oRelatedWall.Width Then
                        '_______________________________________________________
                        'только первая - наугад
                        oSpWallBoundary = oBoundaryLine
                        Exit For
                    End If
                Next

                'Затем расчитать точки в осевых ...
                '_______________________________________________________
                'вставка точек смещенных от осевой


                If oSpWallBoundary Is Nothing Then Continue For

                Dim local_justification As Justification
                local_justification = _justification

                Dim local_layoutRule As ByCategory.RulesConfiguration.LayoutRule
                local_layoutRule = _layoutRule

                Dim local_namberOfRows As Integer
                local_namberOfRows = number


                Dim width As Double, height As Double
                height = 0
                width = 0

                ' width and height are filled by reference from the source instance; width sets
                ' how far the layout extends to each side of it.
                RoomWalls.GetWidthAndHeight(oFamilyInstance, width, height)

                Dim tSpHorizontalDirection As XYZ = Nothing

                Dim tSpVerticalDirection As XYZ = Nothing
                Dim tSpBackVerticalDirection As XYZ = Nothing

                Dim tSpZeroPoint As XYZ = Nothing
                Dim tSpEndPoint As XYZ = Nothing

                tSpZeroPoint =
                   New XYZ(CurveUtils.GetEndPoint(oSpWallBoundary, 0).X,
                            CurveUtils.GetEndPoint(oSpWallBoundary, 0).Y,
                             CurveUtils.GetEndPoint(oSpWallBoundary, 0).Z)
                tSpEndPoint =
                    New XYZ(CurveUtils.GetEndPoint(oSpWallBoundary, 1).X,
                             CurveUtils.GetEndPoint(oSpWallBoundary, 1).Y,
                              CurveUtils.GetEndPoint(oSpWallBoundary, 1).Z)


                ' The unit direction runs from the segment's start to its end; all offsets along
                ' the wall use it, and tSpBackVerticalDirection is its opposite.
                tSpVerticalDirection = (tSpEndPoint - tSpZeroPoint).Normalize
                tSpHorizontalDirection = tSpVerticalDirection
                tSpBackVerticalDirection = tSpVerticalDirection * -1

                ' Example: width 2 ft and HorizontalOffset 0.5 ft give a half-span of 1.5 ft, so
                ' EndPoint1 = P + 1.5d and EndPoint2 = P − 1.5d, 3 ft apart.
                Dim tSpEndPoint1 As XYZ = oWallLocationPointProjected +
                    (tSpHorizontalDirection * ((width / 2.0) + HorizontalOffset))
                Dim tSpEndPoint2 As XYZ = oWallLocationPointProjected +
                    (tSpBackVerticalDirection * ((width / 2.0) + HorizontalOffset))

                ' A half-span near zero (e.g. width 1 ft, HorizontalOffset −0.5 ft) makes both
                ' points meet at P; the row then falls back to one centred element.
                If Math.Abs(tSpEndPoint1.DistanceTo(tSpEndPoint2)) < 0.001 Then

                    local_justification = Justification.Center
                    local_layoutRule = ByCategory.RulesConfiguration.LayoutRule.Single
                    local_namberOfRows = 1
                End If

                Dim tSpVStartPoint As New XYZ(tSpEndPoint1.X, tSpEndPoint1.Y, tSpEndPoint1.Z)
                Dim tSpHStartPoint As New XYZ(tSpEndPoint2.X, tSpEndPoint2.Y, tSpEndPoint2.Z)
                ' Span length, equal to |width + 2·HorizontalOffset|; it fixes the base line's
                ' length for every justification except Distributed.
                Dim tSpEndHDistanceFromZeroPointInFt As Double = tSpVStartPoint.DistanceTo(tSpHStartPoint)


#Region "Выравнивание точек по осевой линии"

                Dim tHStartPoint As XYZ = Nothing

                Dim tVEndPoint As XYZ = Nothing

                ' Chooses the base line's start: Begin/Distributed use EndPoint1, End uses
                ' EndPoint2, Center uses their midpoint (about P). Any other value leaves it
                ' Nothing and the row is skipped.
                Select Case local_justification

                    Case Justification.Begin, Justification.Distributed
                        tHStartPoint = tSpVStartPoint 'tHStartPoint при равнении стараемся не изменять
                    Case Justification.End
                        tHStartPoint = tSpHStartPoint
                    Case Justification.Center

                        If Math.Abs(tSpVStartPoint.DistanceTo(tSpHStartPoint)) < 0.001 Then
                            tHStartPoint = tSpVStartPoint
                        Else
                            Dim tMiddleLine As Line = LineUtils.NewLineBound(tSpVStartPoint, tSpHStartPoint)
                            tHStartPoint = CurveUtils.GetMiddlePointOfCurve(tMiddleLine)
                        End If
                End Select

                If tHStartPoint Is Nothing Then Continue For

                'Сдвиг нулевой точки согласно расположения
                '(расположение назад или вперед)

                If _layoutDirection = ByCategory.RulesConfiguration.LayoutDirection.Down Then
                    ' Down reverses the running direction. With the 3 ft example, Begin+Up runs
                    ' P+1.5d → P+4.5d while Begin+Down runs P+1.5d → P−1.5d.
                    tSpVerticalDirection *= -1
                End If
                tVEndPoint = tHStartPoint + ((tSpVerticalDirection) * tSpEndHDistanceFromZeroPointInFt)


                ' Distributed ignores the direction and always spans exactly EndPoint1 →
                ' EndPoint2.
                If local_justification = Justification.Distributed Then
                    tHStartPoint = tSpVStartPoint
                    tVEndPoint = tSpHStartPoint
                End If

                Dim flip As Boolean = False

                ' Passed to GetPointsOnLine_new for the Single layout rule, which the degenerate
                ' case above also forces.
                If local_layoutRule = ByCategory.RulesConfiguration.LayoutRule.Single Then
                    flip = True
                End If

                Dim baseHLine As Line = Nothing

                ' A zero-length span still gets a 0.5 ft line along the running direction, so that
                ' a bound line can always be built.
                If tHStartPoint.DistanceTo(tVEndPoint) < 0.001 Then
                    baseHLine = LineUtils.NewLineBound(tHStartPoint, tHStartPoint + ((tSpVerticalDirection) * 0.5))
                Else
                    baseHLine = LineUtils.NewLineBound(tHStartPoint, tVEndPoint)
                End If

                ' Point justification: Distributed+Down → Distributed, Distributed+Up → Center,
                ' all other justifications → Begin. Distributed with any other direction leaves
                ' the list Nothing, and the row is skipped.
                Dim insertPoints As List(Of XYZ) = Nothing
                If local_justification = Justification.Distributed Then
                    If _layoutDirection = ByCategory.RulesConfiguration.LayoutDirection.Down Then

                        'insert in start and end points
                        insertPoints =
                            GetPointsOnLine_new(baseHLine, 0, 0, flip, local_namberOfRows, distance, _
                                                Justification.Distributed)

                    ElseIf _layoutDirection = ByCategory.RulesConfiguration.LayoutDirection.Up Then

                        insertPoints =
                        GetPointsOnLine_new(baseHLine, 0, 0, flip, local_namberOfRows, distance, _
                                Justification.Center)
                    End If

                Else

                    insertPoints =
                        GetPointsOnLine_new(baseHLine, 0, 0, flip, local_namberOfRows, distance, _
                                            Justification.Begin)
                End If

#End Region

                '_______________________________________________________
                'Вставка точек точек
                '_______________________________________________________
                'Вставка точек стен

                If insertPoints Is Nothing Then
                    Continue For
                End If

                ' Each point is wrapped in its own Try, so a failed insertion does not stop the
                ' remaining points of the row.
                For k = 0 To insertPoints.Count - 1

                    Try
                        ' Face, Wall and Place hosts get one element per point; Line hosts join
                        ' consecutive points; any other host type uses the ceiling helper.
                        If hostType = ByCategory.RulesConfiguration.HostType.Face Then
                            InsetElementFace(uiApp, oFamilySymbol, oRelatedWall, insertPoints(k), _
                                             oSpatialElement, elevation, oSpWallBoundary, tmpFamilyInstance)
                        ElseIf hostType = ByCategory.RulesConfiguration.HostType.Wall Then

                            InsetElementWall(uiApp, oFamilySymbol, oRelatedWall, insertPoints(k), oSpatialElementPoint, elevation, oSpWallBoundary,
                                             LevelUtils.Level(oFamilyInstance), tmpFamilyInstance, oSpatialElement)
                        ElseIf hostType = ByCategory.RulesConfiguration.HostType.Place Then
                            InsetElementPoint(uiApp, oFamilySymbol, insertPoints(k), oFamilyInstance, oRelatedWall, _
                                              oSpatialElement, oSpWallBoundary, offset, elevation, tmpFamilyInstance)

                        ElseIf hostType = ByCategory.RulesConfiguration.HostType.Line Then
                            ' With n points the Line branch creates n − 1 segments (0–1, 1–2, …);
                            ' for k = 0 this Continue skips SetParameterChanger as well.
                            If k = 0 Then Continue For
                            'Кривая получаемая путем создания
                            'Линии соединяющие поочередно первую с 2й, затем 2-ю с 3й..
                            'других точек

                            InsetElementLine(uiApp, oFamilySymbol, insertPoints(k - 1), insertPoints(k), oFamilyInstance, oRelatedWall, _
                                             oSpatialElement, oSpWallBoundary, offset, elevation, tmpFamilyInstance)
                        Else
                            InsetElementCeiling(uiApp, oFamilySymbol, insertPoints(k), oFamilyInstance, oRelatedWall, _
                                        oSpatialElement, oSpWallBoundary, offset, elevation, tmpFamilyInstance)
                        End If

                        ' tmpFamilyInstance is declared once per row and handed on here after each
                        ' insert call; SetParameterChanger returns at once when it is Nothing.
                        SetParameterChanger(tmpFamilyInstance, oFamilyInstance, oElementSet, oParameterChanger,
                           hostType,
                                     offset)

                    Catch ex As Exception
                    End Try

                Next
            Catch ex As Exception

            End Try
        Next
    End Sub

#End Region


#Region "SetParameterChanger"

    ''' <summary>
    ''' Переносит на вставленный элемент фазу, смещение и параметры связанного элемента и добавляет его в набор
    ''' </summary>
    Private Sub SetParameterChanger(ByRef oFamilyInstance As FamilyInstance,
                                    ByRef relatedFamilyInstance As FamilyInstance,
                                    ByRef oElementSet As ElementSet,
                                    ByRef oParameterChanger As ParameterChanger,
                                    ByVal hostType As ByCategory.RulesConfiguration.HostType,
                                    ByVal offset As Double)
        Try

            ' Without a created instance nothing is copied and nothing is added to the set.
            If oFamilyInstance Is Nothing Then Return

            Dim relatedPh As Phase

            Try


                relatedPh = PhaseUtils.GetPhase(relatedFamilyInstance)
                ' Gives the new element the source's creation phase; any failure, such as no phase
                ' being found, is ignored and the remaining steps still run.
                oFamilyInstance.Parameter(BuiltInParameter.PHASE_CREATED).Set(relatedPh.Id)

            Catch ex As Exception
            End Try

            ' The offset parameter name is built from the host type, so each host kind writes to
            ' its own offset parameter.
            Dim paramName As String = "Offset " &
            FamilyInstanceHost.TranslateHostTypesBased(hostType)

            ParameterUtils.SetParameterValue(oFamilyInstance, paramName, offset)

            ' Copies parameters from the source to the new instance through the changer built from
            ' _relatedElements1; the flag on the next line records that parameters were changed.
            oParameterChanger.Change(relatedFamilyInstance, oFamilyInstance, True)
            _relatedElementsParametersChanged = True

            Try
                ' Regeneration lets the copied values and offset take effect before the element is
                ' recorded; its failure is ignored.
                oFamilyInstance.Document.Regenerate()
            Catch ex As Exception
            End Try

            ' This line is reached only when the steps above did not throw; an exception in
            ' SetParameterValue or Change skips the insertion into the set.
            oElementSet.Insert(oFamilyInstance)


        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Переносит на вставленный элемент фазу, смещение и параметры связанного элемента и добавляет пару в набор
    ''' </summary>
    Private Sub SetParameterChanger(ByRef oFamilyInstance As FamilyInstance,
                                    ByRef relatedFamilyInstance As FamilyInstance,
                                    ByRef oElementSet As InsertedElementData,
                                    ByRef oParameterChanger As ParameterChanger,
                                    ByVal hostType As ByCategory.RulesConfiguration.HostType,
                           ByVal offset As Double)
        Try

            If oFamilyInstance Is Nothing Then Return

            Dim relatedPh As Phase

            Try


                relatedPh = PhaseUtils.GetPhase(relatedFamilyInstance)
                oFamilyInstance.Parameter(BuiltInParameter.PHASE_CREATED).Set(relatedPh.Id)

            Catch ex As Exception
            End Try

            Dim paramName As String = "Offset " &
            FamilyInstanceHost.TranslateHostTypesBased(hostType)

            ' Same offset handling as the ElementSet overload; the new value is written before
            ' parameters are copied from the source.
            ParameterUtils.SetParameterValue(oFamilyInstance, paramName, offset)

            oParameterChanger.Change(relatedFamilyInstance, oFamilyInstance, True)
            _relatedElementsParametersChanged = True

            Try
                oFamilyInstance.Document.Regenerate()
            Catch ex As Exception
            End Try

            ' Stores the source and created instance as a pair; as in the other overload, any
            ' earlier exception prevents the pair from being recorded.
            oElementSet.AddItem(relatedFamilyInstance, oFamilyInstance)


        Catch ex As Exception

        End Try
    End Sub


#End Region


#End Region

End Class
