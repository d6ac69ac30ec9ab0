' Places family instances and groups in the active Revit document according to per-row insertion
' rules. InsetElements_new walks the selected component rows, resolves each Id to a FamilySymbol
' or GroupType, looks up its rule configuration through _controler and dispatches to a
' rule-specific routine that appends results to one shared InsertedElementData. After each row it
' can group that row's new items and copy parameter values from related elements.
' InsetElements2RoomLine spreads points along one room boundary segment and, per host type, calls
' a single-point placer such as InsetElementPoint, which finds the room side of the wall before
' creating and rotating the instance inside a sub-transaction. Most failures are caught and
' ignored so one bad row or point does not stop the rest.
Imports System.Data

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports ZenneNia.Extentions.InsertElements
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports ZenneNia.UnitUtilities

Imports TelveTor.DebugUtilities
Imports TelveTor.ElementExtentions.StorageClasses
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports TelveTor.MepUtils
Imports TelveTor.Utilities



Partial Public Class ElementInserRules
    Inherits Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

#Region "Initialization"
#End Region
    ''' <summary>
    ''' Вставка элементов в точке
    ''' </summary>
    ''' <param name="uiApp"></param>
    ''' <param name="oFamilySymbol"></param>
    ''' <param name="insertionPoint"></param>
    ''' <param name="relatedFamilyInstance">элемент к которому привязывается вставляемое семейство</param>
    ''' <param name="wall">Стена, к которой вставляется семейство</param>
    ''' <param name="room"></param>
    ''' <param name="line">Линия к которой вставляется семейство</param>
    ''' <param name="offset">Смещение</param>
    ''' <param name="elevation">Отметка</param>
    ''' <param name="oFamilyInstance">Вставленное семейство</param>
    ''' <remarks></remarks>
    Private Overloads Sub InsetElementPoint(
        ByVal uiApp As UIApplication,
        ByVal oFamilySymbol As FamilySymbol,
        ByVal insertionPoint As XYZ,
        ByVal relatedFamilyInstance As FamilyInstance,
        ByVal wall As Wall,
        ByVal room As SpatialElement,
        ByVal line As Line,
        ByVal offset As Double,
        ByVal elevation As Double,
        ByRef oFamilyInstance As FamilyInstance)

        ' Snaps the candidate point onto the boundary line; when no projection comes back nothing
        ' is placed and oFamilyInstance keeps the value the caller passed in.
        Dim insertionPointProjected As XYZ = ProjectionUtils.GetPointProjected(line, insertionPoint)
        If insertionPointProjected Is Nothing Then Exit Sub
        Dim point As XYZ

        Dim roomCheck As SpatialElement = Nothing
        ' The probe is pushed off the line along the wall normal by offset plus 0.1, so with
        ' offset 0.5 it sits 0.6 from the projected point; that probe point also becomes the
        ' insertion point if it falls in the room.
        Dim point_right As XYZ = wall.Orientation.Normalize * (offset + 0.1)
        point = insertionPointProjected + point_right
        ' The room lookups use the related instance's phase, so a room that exists only in another
        ' phase is not matched.
        Dim phase = PhaseUtils.GetPhase(relatedFamilyInstance)
        Dim roomCheck_right As SpatialElement = SpatialElementUtils.GetSpatialElementAtPoint(uiApp.ActiveUIDocument.Document, phase, point, False)
        ' Rooms are compared by UniqueId; a match means the probe on the wall's orientation side
        ' lies inside the requested room, and point stays on that side.
        If Not roomCheck_right Is Nothing AndAlso roomCheck_right.UniqueId = room.UniqueId Then
            roomCheck = roomCheck_right
        Else
            ' Otherwise the opposite side is tried, and point is overwritten so the left probe
            ' becomes the insertion point if it matches.
            Dim point_left As XYZ = wall.Orientation.Normalize * -1 * (offset + 0.1)
            point = insertionPointProjected + point_left
            Dim roomCheck_left As SpatialElement = SpatialElementUtils.GetSpatialElementAtPoint(uiApp.ActiveUIDocument.Document, phase, point, False)
            If Not roomCheck_left Is Nothing AndAlso roomCheck_left.UniqueId = room.UniqueId Then
                roomCheck = roomCheck_left
            End If

        End If
        'Check Location Point Room

        If roomCheck Is Nothing Then
            ' Neither side lies in the requested room, so nothing is created.
            Exit Sub
        End If
        ' This sub-transaction is handed to CheckIfInBoundery at the end; if an exception occurs
        ' while it is still open, it is rolled back here.
        Dim tr = New SubTransaction(uiApp.ActiveUIDocument.Document)
        ' If the sub-transaction does not start, the method ends silently without placing
        ' anything.
        If tr.Start = TransactionStatus.Started Then
            Try
                ' The instance is created at the room-side probe point on the room's level as a
                ' non-structural element.
                oFamilyInstance = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(point, oFamilySymbol, LevelUtils.Level(room), Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                Try
                    ' Regeneration makes the new instance's Location and FacingOrientation current
                    ' before they are read; its errors are ignored.
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception
                End Try

                Dim locationPoint = CType(oFamilyInstance.Location, LocationPoint).Point
                Dim translation As XYZ = New XYZ(0, 0, 1)
                ' A vertical axis through the placed point, 10 units long, is the rotation axis,
                ' so rotation only turns the instance in plan.
                Dim derivedAxis As Line = LineUtils.NewLineBound(locationPoint, New XYZ(locationPoint.X, locationPoint.Y, locationPoint.Z + 10))
                Dim orientandInsert As XYZ = oFamilyInstance.FacingOrientation.Normalize
                Dim orientandMain As XYZ = relatedFamilyInstance.FacingOrientation.Normalize

                ' When the related instance faces straight up or down (within 0.001 rad of +Z or
                ' -Z), its facing has no horizontal direction to align with, so the wall normal is
                ' used instead.
                If Math.Abs(orientandMain.AngleTo(translation)) < 0.001 Or Math.Abs(Math.PI - orientandMain.AngleTo(translation)) < 0.001 Then
                    orientandMain = wall.Orientation.Normalize
                End If

                ' Signed angle about +Z from the new instance's facing to the target facing; for
                ' example, facing +X with target +Y gives π/2, a 90° counterclockwise turn.
                Dim angl As Double = orientandInsert.AngleOnPlaneTo(orientandMain, translation)

                TransformationUtils.RotateElement(oFamilyInstance, derivedAxis, angl, True)
                ' Elevation is applied after rotation, and the second regeneration below makes the
                ' final position current for the boundary check.
                ParameterUtils.SetParameterValue(oFamilyInstance, Autodesk.Revit.DB.BuiltInParameter.INSTANCE_ELEVATION_PARAM, elevation)

                Try
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception

                End Try
                ' CheckIfInBoundery receives the still-open sub-transaction, so finishing or
                ' rolling it back is left to that call.
                CheckIfInBoundery(uiApp, tr, oFamilyInstance, line)
            Catch
                ' Rolls back only if the sub-transaction is still open, then rethrows;
                ' InsetElements2RoomLine catches the exception per point.
                If tr.GetStatus() = TransactionStatus.Started Then tr.RollBack()
                Throw
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Вставка элементов по границе помешения
    ''' </summary>
    ''' <param name="uiApp"></param>
    ''' <param name="oElementSet"></param>
    ''' <param name="boundarySegment"></param>
    ''' <param name="startDistance">Начало вставки от начальной точки отрезка</param>
    ''' <param name="endDistance">Конец вставки от конечной точки отрезка</param>
    ''' <remarks></remarks>
    Private Overloads Sub InsetElements2RoomLine(ByVal uiApp As UIApplication,
        ByVal oElementSet As InsertedElementData,
        ByVal boundarySegment As BoundarySegment,
        ByRef startDistance As Double,
        ByRef endDistance As Double,
        ByVal distance As Double,
        ByVal elevation As Double,
        ByVal offset As Double,
        ByVal _justification As Global.ZenneNia.Extentions.InsertElements.InsertElements.Justification,
        ByVal _layoutDirection As Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.LayoutDirection,
        ByVal hostType As Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.HostType,
        ByVal oFamilySymbol As FamilySymbol,
        ByVal room As SpatialElement,
        ByVal relatedFamilyInstance As FamilyInstance,
        ByRef oParameterChanger As ParameterChanger)

        ' A room without a location point gets no elements along this segment.
        Dim locationPointRoom = LocationUtils.GetLocationPointPoint(room)
        If locationPointRoom Is Nothing Then Exit Sub

        Dim isMirrored As Boolean = False
        Dim startRotationAngle As Integer = 0
        Dim pointsOnLine As List(Of XYZ) = Nothing
        Dim oFamilyInstance As FamilyInstance = Nothing
        Dim line As Curve = boundarySegment.Curve

        ' The segment's bounding element serves as the wall for every host type dispatched below.
        Dim wall = CType(boundarySegment.Element, Wall)

        Dim _startDistanceController As Double = 0
        Dim _endDistanceController As Double = 0

        ' The two controller values start at zero, are passed to the point generator together with
        ' the distances and justification, and are read back right after the call.
        pointsOnLine = GetPointsOnLine_new(line,
                                           startDistance,
                                           endDistance,
                                           isMirrored,
                                           startRotationAngle,
                                           distance,
                                           _justification, _startDistanceController, _endDistanceController)

        ' The difference of the controller values is written back through the ByRef distance on
        ' the side the layout runs toward: endDistance for Backword, startDistance for any other
        ' direction.
        If _layoutDirection = Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.LayoutDirection.Backword Then
            endDistance = _startDistanceController - _endDistanceController
        Else
            startDistance = _startDistanceController - _endDistanceController
        End If

        For Each item In pointsOnLine
            ' Reset per point so a point that places nothing is not mistaken for the previous
            ' point's instance.
            oFamilyInstance = Nothing
            Try
                ' Each host type has its own placer; only the Wall case receives the room's
                ' location point and level, while Point and Ceiling receive the related instance
                ' and offset.
                Select Case hostType
                    Case Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.HostType.Face
                        'Вставить в стенз (пол, потолок)
                        'Проверить что лежит внутри границы помещения
                        InsetElementFace(uiApp, oFamilySymbol, wall, item, room, elevation, line, oFamilyInstance)

                    Case Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.HostType.Wall
                        InsetElementWall(uiApp, oFamilySymbol, wall, item, locationPointRoom, elevation, line, LevelUtils.Level(room), oFamilyInstance, room)
                    Case Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.HostType.Point
                        'Вставить в точку на трубу
                        InsetElementPoint(uiApp, oFamilySymbol, item, relatedFamilyInstance, wall, room, line, offset, elevation, oFamilyInstance)
                    Case Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.HostType.Ceiling
                        InsetElementCeiling(uiApp, oFamilySymbol, item, relatedFamilyInstance, wall, room, line, offset, elevation, oFamilyInstance)
                End Select
                ' Parameter setup runs only for points that actually produced an instance.
                If oFamilyInstance IsNot Nothing Then SetParameterChanger(oFamilyInstance, relatedFamilyInstance, oElementSet, oParameterChanger, hostType, offset)
            Catch ex As Exception
                'Продолжаем вставку элементов даже если при вставке на одну точку вызвано исключение
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Returns Nothing in modeless mode or when creating or starting the sub-transaction throws, so
    ''' callers have to handle a Nothing result.
    ''' </summary>
    Private Function StartSubTransaction(ByVal document As Document) As SubTransaction
        Try
            If Modless Then Return Nothing
            Dim tr = New SubTransaction(document)
            tr.Start()
            Return tr
        Catch ex As Exception

        End Try
        Return Nothing


    End Function

    ''' <summary>
    ''' Every row adds to the one returned InsertedElementData, so the result holds all rows'
    ''' successful insertions in row order.
    ''' </summary>
    Friend Function InsetElements_new(selectedComponets As DataGridView, ByRef relatedElements As DataGridView, ByVal uiApp As UIApplication) As InsertedElementData

        ' With a row filter active, only the visible related rows are copied into
        ' _relatedElements1; that table later feeds each ParameterChanger.
        Dim dt = CType(relatedElements.DataSource, DataTable)
        If Not String.IsNullOrEmpty(dt.DefaultView.RowFilter) Then
            _relatedElements1 = dt.DefaultView.ToTable()
        Else
            _relatedElements1 = dt
        End If
        _uiApp = uiApp

        Dim elemSet As InsertedElementData = New InsertedElementData()
        Dim SEIndex As Integer

        ' The first pass gathers distinct FamilySymbols from rows with a positive Id whose rule is
        ' ElementsOnFace.
        Dim hashSet As HashSet(Of FamilySymbol) = New HashSet(Of FamilySymbol)

        For Each rowComponent As DataGridViewRow In selectedComponets.Rows
            Dim Id = CType(rowComponent.Cells("Id").Value, Integer)
            Dim rulesConfigurationItem As RulesConfigurationItem = _controler.GetRulesConfigurationItem(Id)
            Select Case rulesConfigurationItem.Rule

                Case ElementInserRulesType.ElementsOnFace

                    If CType(rowComponent.Cells("Id").Value, Integer) > 0 Then
                        Dim element As Element = CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, rowComponent.Cells("Id").Value)
                        If TypeOf element Is FamilySymbol Then
                            Dim familySymbol As FamilySymbol = CType(element, FamilySymbol)
                            hashSet.Add(familySymbol)
                        End If
                    End If
            End Select
        Next
        ' The second pass does the placement; each row runs in its own Try, so an exception skips
        ' only the rest of that row, including its regeneration and refresh.
        SEIndex = 0
        For Each selectedComponetRow As DataGridViewRow In selectedComponets.Rows
            Try
                ' Rows with a zero or negative Id are skipped.
                If CType(selectedComponetRow.Cells("Id").Value, Integer) > 0 Then
                    Dim Id = CType(selectedComponetRow.Cells("Id").Value, Integer)
                    Dim element = CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, Id)
                    If TypeOf element Is FamilySymbol Then
                        Dim familySymbol As FamilySymbol = CType(element, FamilySymbol)
                        Dim rulesConfigurationItem As RulesConfigurationItem = _controler.GetRulesConfigurationItem(Id)
                        ' _ruleParameterSet is overwritten per row, so the rule routines below and
                        ' the Group check read this row's parameters.
                        _ruleParameterSet = _controler.GetParameterSetFromRulesConfiguration(rulesConfigurationItem)

                        If familySymbol Is Nothing Then Continue For
                        ' Item count before this row marks where its additions start; for example,
                        ' 3 items before and 2 added means indices 3 and 4 are grouped.
                        Dim itemsBefore As Integer = If(elemSet.Items Is Nothing, 0, elemSet.Items.Count)
                        Select Case rulesConfigurationItem.Rule
                            Case ElementInserRulesType.ElementsInWall
                                InsetElementsElementsInWall(uiApp, _ruleParameterSet, familySymbol, elemSet, rulesConfigurationItem)
                            Case ElementInserRulesType.ElementsUnderWindowPower
                                InsetElementsUnderWindowsPower_new(uiApp, elemSet, familySymbol, _ruleParameterSet, CType(selectedComponetRow.Cells("HostType").Value, String))
                            Case ElementInserRulesType.ElementsUnderDoor, ElementInserRulesType.ElementsOverDoor
                                InsetElementsUnderWindowsPower_new1(uiApp, elemSet, familySymbol, _ruleParameterSet, CType(selectedComponetRow.Cells("HostType").Value, String))
                            Case ElementInserRulesType.ElementsNearDoor
                                InsetElementsNearDoors_new(uiApp, elemSet, familySymbol, _ruleParameterSet)
                            Case ElementInserRulesType.PlintusesOnWallBottom
                                InsetElementsPlintus_new(uiApp, elemSet, familySymbol, _ruleParameterSet)
                            Case ElementInserRulesType.LocationPoint
                                InsetElementsRoomLocationPoint_new(uiApp, familySymbol, elemSet, "", _ruleParameterSet)
                            Case ElementInserRulesType.ElementsOnLocationLineVertical
                                InsetElementsFaceLocationCurveIntersection_new(uiApp, familySymbol, elemSet, _ruleParameterSet)
                            Case ElementInserRulesType.CeilingsElements
                                InsetElementsCeiling(uiApp, familySymbol, elemSet, rulesConfigurationItem)
                            Case ElementInserRulesType.WallsConnections
                                InsetElementsColumnConnection_new(uiApp, familySymbol, elemSet, _ruleParameterSet)
                            Case ElementInserRulesType.VerticalElements
                                InsetElementsPointFace(uiApp, familySymbol, elemSet, False, True, True)
                            Case ElementInserRulesType.VerticalElementsUpsideDown
                                InsetElementsPointFace(uiApp, familySymbol, elemSet, True, True, True)
                            Case ElementInserRulesType.ElementsOnLineOffset
                                InsetElementsLineFace_new(uiApp, _ruleParameterSet, familySymbol, elemSet, False, True, rulesConfigurationItem)
                            Case ElementInserRulesType.ElementsOnLineOffsetUpsideDown
                                InsetElementsLineFace_new(uiApp, _ruleParameterSet, familySymbol, elemSet, True, True, rulesConfigurationItem)
                            Case ElementInserRulesType.ElementsOnLineVertical
                                'Вставка элементов по линии в вертикальной стене
                                InsetElementsVerticalLineFace_new(uiApp, _ruleParameterSet, familySymbol, elemSet, False, True, rulesConfigurationItem)
                            Case ElementInserRulesType.ElementsOnLine
                                'Вставка элементов по линии
                                InsetElementsLine_new(uiApp, _ruleParameterSet, familySymbol, elemSet)
                            Case ElementInserRulesType.ElementsOnLineWithSplit
                                InsetElementsLineWithSplit(
                                    uiApp,
                                    _ruleParameterSet,
                                    familySymbol,
                                    elemSet)
                        End Select

                        ' elemSet is shared by all rows, so the group is built only from the items
                        ' placed by this row. NewGroup failures are ignored.
                        Dim useGroups = _ruleParameterSet.GetValueBoolean("Group")
                        If useGroups Then
                            Try
                                Dim selset = New List(Of ElementId)()
                                Dim itemIndex As Integer = 0
                                For Each item In elemSet.Items
                                    If itemIndex >= itemsBefore Then selset.Add(item.InsertedElement.Id)
                                    itemIndex += 1
                                Next
                                Dim gr = uiApp.ActiveUIDocument.Document.Create.NewGroup(selset)
                            Catch errr As Exception

                            End Try

                        End If
                    ElseIf TypeOf element Is GroupType Then
                        Dim groupType As GroupType = CType(element, GroupType)

                        Try
                            InsetElementsLocationPoint(
                                uiApp, groupType, elemSet)
                        Catch ex As Exception

                        End Try

                    End If
                    Try
                        ' This runs after FamilySymbol and GroupType rows alike and walks every
                        ' item collected so far, not only this row's, so items from earlier rows
                        ' pass through the changer again on later rows.
                        If elemSet IsNot Nothing AndAlso elemSet.Items IsNot Nothing AndAlso elemSet.Items.Count > 0 Then
                            ' Regenerating with a view refresh makes inserted elements current
                            ' before parameter values are copied onto them.
                            DocumentRefreshUtils.RegenerateWithRefreshActiveView(uiApp)


                            Dim pc = New ParameterChanger(_relatedElements1)
                            Dim parametersNames As List(Of String) = pc.GetParametersNames()
                            ' With no parameter names from the changer, each item goes through the
                            ' Change overload that takes a BuiltInParameterGroup value, and Exit
                            ' Try skips the other loop.
                            If parametersNames Is Nothing OrElse parametersNames.Count = 0 Then

                                For Each item In elemSet.Items
                                    pc.Change(item.RelatedElement, item.InsertedElement, CType(-5000165, BuiltInParameterGroup))
                                Next
                                Exit Try
                            End If

                            ' Otherwise every item uses the Change overload taking False.
                            For Each item In elemSet.Items
                                pc.Change(item.RelatedElement, item.InsertedElement, False)
                            Next


                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' Regeneration and view refresh follow each row whatever its outcome; regeneration
                ' errors are ignored.
                Try
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception

                End Try
                uiApp.ActiveUIDocument.RefreshActiveView()
            Catch ex As Exception

            End Try
        Next


        ' Returned even when rows failed, holding whatever was placed successfully.
        Return elemSet
    End Function

    ''' <summary>
    ''' Resolves the rule item by matching the row's Rule cell value against the Rule column of its
    ''' combo box's DataTable; a null cell value is compared as Guid.Empty.
    ''' </summary>
    Private Function GetRulesConfigurationItem(drComponent As DataGridViewRow) As RulesConfigurationItem

        Try
            Dim cbc = CType(drComponent.Cells("Rule"), DataGridViewComboBoxCell)
            Dim dtt = CType(cbc.DataSource, DataTable)


            Dim rulesName = If(drComponent.Cells("Rule").Value, Guid.Empty)
            Dim rules = From row In dtt
                        Where row.Field(Of Guid)("Rule") = rulesName
                        Select row, RulesConfigurationItem = row.Field(Of RulesConfigurationItem)("RulesConfigurationItem")
            ' Only a single match is accepted; zero or several matches, or any exception such as a
            ' missing column or a DataSource that is not a DataTable, end with Nothing.
            If rules.Count = 1 Then
                For Each item In rules
                    Return item.RulesConfigurationItem
                Next

            End If

        Catch ex As Exception

        End Try
        Return Nothing
    End Function



End Class
