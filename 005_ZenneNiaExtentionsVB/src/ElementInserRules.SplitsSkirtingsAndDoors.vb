' Inserts family instances into MEP runs and spatial elements according to rule parameters. It
' splits pipes, ducts, conduits and cable trays at computed points and joins the halves with union
' fittings. It also adds skirtings along rooms or spaces and places elements beside doors or under
' windows. Each routine reads its settings from a RuleParameterSet, converts lengths to Revit
' internal units, walks rows of the shared _relatedElements1 table or rows from GetRows, and
' records created instances with their source element in the InsertedElementData set. The document
' is regenerated between steps so later geometry, connector and containment queries see the
' changes just made, and per-row exceptions are swallowed so the loop moves on.
Imports System.Runtime.InteropServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports TelveTor.MepUtils
Imports ZenneNia.Extentions.Common.Serializations
Imports ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
Imports ZenneNia.Extentions.InsertElements
Imports ZenneNia.UnitUtilities

Partial Public Class ElementInserRules
    Inherits Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules


    ''' <summary>
    ''' Splits each MEP curve in _relatedElements1 at points laid out along its line and places a
    ''' union fitting of the rule's family type at each split. The points come from
    ''' GetPointsOnLineByRuleParameters, using either a fixed spacing or a fixed count, and are
    ''' shifted sideways by the Offset rule value before splitting.
    ''' </summary>
    Private Sub InsetElementsSplit(ByVal uiApp As UIApplication, ByVal oRuleParameterSet As RuleParameters.RuleParameterSet, ByVal oFamilySymbol As FamilySymbol, ByVal oElementSet As StorageClasses.InsertedElementData)
        Dim oDoc As Document = uiApp.ActiveUIDocument.Document
        Dim _offset As Double
        Dim elevation As Double
        Dim insertlen As Double
        Dim insertlen_sum As Double
        Dim lengthOffsetFormat As Double
        Dim justification As Global.ZenneNia.Extentions.InsertElements.InsertElements.Justification
        Dim offset As Double
        Dim layoutDirection As Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.LayoutDirection
        Dim layoutRule As Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.LayoutRule
        Dim layoutConstL As Boolean
        Dim layoutVal As String
        Dim justifVal As String

        Dim layoutRuleVal As String
        Dim layoutNumber As Integer
        Dim layoutNumberValue As Double
        Dim mepParameterChanger As New ParameterChanger(_relatedElements1)

        ' Rule values are read in user units and converted to internal units below. The
        ' LayoutDirection value is read into offset here only to be cast to the enum; offset is
        ' later overwritten with the converted Offset value.
        _offset = oRuleParameterSet.GetValueDouble("Offset", 0)
        elevation = oRuleParameterSet.GetValueDouble("Elevation", 0)


        offset = oRuleParameterSet.GetValueDouble("LayoutDirection", 0)
        insertlen_sum = oRuleParameterSet.GetValueDouble("SEExtension", 0)
        layoutRuleVal = oRuleParameterSet.GetValueString("LayoutRule")
        layoutVal = oRuleParameterSet.GetValueString("LayoutRuleValue")
        justifVal = oRuleParameterSet.GetValueString("Justification")

        ' The string rule values hold enum integers; CInt converts them and VB narrows them
        ' implicitly to the enum types.
        layoutRule = CInt(layoutRuleVal)
        justification = CInt(justifVal)
        layoutDirection = CInt(offset)

        layoutNumberValue = 0
        layoutNumber = 0
        layoutConstL = False

        ' Any SEExtension above the 0.0001 tolerance ends the routine with nothing inserted, so
        ' the layout below runs only when the extension is zero or negative.
        If insertlen_sum > 0.0001 Then Exit Sub
        ' In Spacing mode the rule value is a distance, converted into lengthOffsetFormat below.
        ' In Number mode it is a count, and layoutConstL tells the point generator to use that
        ' count instead.
        Select Case layoutRule
            Case Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.LayoutRule.Spacing
                layoutNumberValue = layoutVal
            Case Global.ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.LayoutRule.Number
                layoutNumber = layoutVal
                layoutConstL = True
        End Select
        insertlen = insertlen_sum
        insertlen = ZenneNia.UnitUtilities.MyUnit.CovertToAPI(insertlen, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        insertlen_sum = ZenneNia.UnitUtilities.MyUnit.CovertToAPI(insertlen_sum, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        lengthOffsetFormat = ZenneNia.UnitUtilities.MyUnit.CovertToAPI(layoutNumberValue, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)

        elevation = ZenneNia.UnitUtilities.MyUnit.CovertToAPI(elevation, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        offset = ZenneNia.UnitUtilities.MyUnit.CovertToAPI(_offset, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)

        For Each row As DataRow In _relatedElements1.Rows
            Dim lineCurve As Curve
            Dim hasSet As Boolean
            Dim loc As Location
            Dim storPoints As List(Of XYZ)
            Dim geomPoints As List(Of XYZ)

            ' Each row carries its element in the ElementObject column; any exception inside a row
            ' silently skips to the next row.
            Try
                Dim elm As Element = row("ElementObject")

                hasSet = False
                ' The fitting family's category decides which curve category may be split: duct
                ' fittings go on ducts, pipe fittings on pipes, conduit fittings on conduits and
                ' cable tray fittings on cable trays. Any other pairing skips the row.
                If oFamilySymbol.Category.Id.IntegerValue = BuiltInCategory.OST_DuctFitting Then
                    If elm.Category.Id.IntegerValue = BuiltInCategory.OST_DuctCurves Then hasSet = True
                End If
                If oFamilySymbol.Category.Id.IntegerValue = BuiltInCategory.OST_PipeFitting Then
                    If elm.Category.Id.IntegerValue = BuiltInCategory.OST_PipeCurves Then hasSet = True
                End If
                If oFamilySymbol.Category.Id.IntegerValue = BuiltInCategory.OST_ConduitFitting Then
                    If elm.Category.Id.IntegerValue = BuiltInCategory.OST_Conduit Then hasSet = True
                End If
                If oFamilySymbol.Category.Id.IntegerValue = BuiltInCategory.OST_CableTrayFitting Then
                    If elm.Category.Id.IntegerValue = BuiltInCategory.OST_CableTray Then hasSet = True
                End If
                If Not hasSet Then Continue For

                Dim levelInfo As ElementInfo = New ElementInfo(elm, True, Nothing, Nothing)
                levelInfo.SetLevelObjectByName()
                Dim oLevel As Level = levelInfo.LevelObject
                ' Round curves report a diameter. When that parameter yields nothing, the width
                ' parameter is read instead, and diam stays 0 if neither exists.
                Dim diam_ As Object = ParameterUtils.GetParameterValue(elm, BuiltInParameter.RBS_PIPE_DIAMETER_PARAM)
                If diam_ Is Nothing Then
                    diam_ = ParameterUtils.GetParameterValue(elm, BuiltInParameter.RBS_CURVE_WIDTH_PARAM)
                End If
                Dim diam As Double = 0
                If Not diam_ Is Nothing Then diam = CDbl(diam_)

                ' Only elements of the active document whose location is a straight LocationCurve
                ' go on; elements of other documents, point-located elements and non-line curves
                ' are skipped.
                If Not DocumentUtils.IsActiveUIDocument(uiApp, elm.Document) Then Continue For
                If elm.Location Is Nothing Then Continue For
                loc = elm.Location

                If Not (TypeOf loc Is LocationCurve) Then Continue For
                ' The recalculated location curve is cloned, so the copy kept in lineCurve is
                ' separate from the element being split below.
                lineCurve = GeometryUtils.LocationExtensionUtils.GetLocationCurveCurveRecalculated(elm).Clone


                If Not (TypeOf lineCurve Is Line) Then Continue For
                If LineUtils.IsLineVertical(lineCurve) <> TriState.False Then
                End If

                Dim startPoint As XYZ = Nothing

                startPoint = TelveTor.Geometry.CurveUtils.GetEndPoint(lineCurve, 0)
                ' Example: a line from (0,0,0) to (10,0,0) gives directionVector (1,0,0). Its
                ' cross product with the Z axis is (0,-1,0), so an Offset of 0.5 ft moves each
                ' split point to y = -0.5.
                Dim directionVector As XYZ = (TelveTor.Geometry.CurveUtils.GetEndPoint(lineCurve, 1) - TelveTor.Geometry.CurveUtils.GetEndPoint(lineCurve, 0)).Normalize
                Dim projectionDirection = directionVector.CrossProduct(New XYZ(0, 0, 1)).Normalize

                geomPoints = GetPointsOnLineByRuleParameters(elm, lineCurve, insertlen, insertlen_sum, layoutConstL, layoutNumber, lengthOffsetFormat, justification, 0, 0)

                If geomPoints Is Nothing Then Continue For

                ' Points are sorted by distance from the curve's start so splits run from start to
                ' end. After each split the loop continues on the piece returned by SplitElement.
                storPoints = (From xPoint In geomPoints
                            Order By xPoint.DistanceTo(startPoint)
                            Select xPoint).ToList()

                For Each nextPoint As XYZ In storPoints
                    Dim oPoint As XYZ = nextPoint.Add(projectionDirection.Multiply(offset))
                    Dim newel As FamilyInstance = Nothing
                    Dim splitElement As Element = Nothing

                    Dim connDist As Double
                    Dim connArray As List(Of Connector) = Nothing
                    Dim symbol As FamilySymbol = oFamilySymbol

                    ' Regenerating before each split lets the previous split and fitting be seen
                    ' by the geometry and connector queries.
                    TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateDocument(oDoc)

                    connArray = Nothing
                    connDist = 0
                    ' Each point gets its own sub-transaction, which needs an enclosing
                    ' transaction already open. A failed split or fitting is rolled back without
                    ' undoing earlier points.
                    Dim tx As New Autodesk.Revit.DB.SubTransaction(oDoc)
                    tx.Start()

                    Try
                        splitElement = GeometryUtils.LocationExtensionUtils.SplitElement(elm, oPoint)

                        TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateDocument(oDoc)

                        ' A union is made only when exactly two connectors meet at the split
                        ' point. With any other count the split is committed without a fitting,
                        ' and newel stays Nothing.
                        Dim foundedConnectors As List(Of Connector) = TelveTor.MepUtils.ConnectorUtils.GetConnectorsAtPoint(oDoc, oPoint)
                        If foundedConnectors IsNot Nothing AndAlso foundedConnectors.Count = 2 Then
                            newel = FittingUtils.NewUnionFitting(oDoc, foundedConnectors.Item(0), foundedConnectors.Item(1), directionVector)
                            TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateDocument(oDoc)
                            ' If the union's connectors fail the check against the original
                            ' element, the rollback also undoes the split. Exit Try skips Commit,
                            ' and clearing newel means no record is added.
                            If Not MepCurveUtils.CheckUnionConnectors(newel, elm, connArray) Then
                                TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateDocument(uiApp)
                                newel = Nothing
                                tx.RollBack()
                                Exit Try
                            End If
                            If newel IsNot Nothing Then
                                ' The new fitting is switched to the rule's family symbol after it
                                ' is created.
                                ElementInfoUtils.ChangeTypeId(newel, oFamilySymbol.Id)

                                ElementTransformUtils.MoveElement(oDoc, newel.Id, XYZ.Zero)

                                TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateDocument(oDoc)
                            End If
                        End If

                        tx.Commit()
                    Catch ex As Exception
                        ' Any exception during the split or fitting creation rolls back the
                        ' sub-transaction, so neither a half-finished split nor a lone fitting
                        ' remains.
                        tx.RollBack()
                    End Try

                    TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateDocument(uiApp)
                    If newel IsNot Nothing Then
                        TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateDocument(uiApp)
                        ' The record pairs the original curve with the fitting and keeps the
                        ' connectors that were passed through CheckUnionConnectors.
                        Dim newItem = oElementSet.AddItem(elm, newel)
                        newItem.Connectors = connArray

                        Try
                            ' Later points in the sorted list are split on the piece returned by
                            ' this split.
                            elm = splitElement
                        Catch ex As Exception

                        End Try

                        ' ProceedConnect2Category receives the original line curve, not the piece
                        ' left after the split.
                        ProceedConnect2Category(newel, oRuleParameterSet, lineCurve)

                    End If
                Next

            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Adds skirtings around each spatial element in _relatedElements1 by handing the work to
    ''' MyBid.AddPlintus.
    ''' </summary>
    Private Sub InsetElementsPlintus_new(ByVal uiApp As UIApplication, oElementSet As StorageClasses.InsertedElementData, oFamilySymbol As FamilySymbol, ByVal oRuleParameterSet As RuleParameters.RuleParameterSet)
        Dim elevation, offsetAgainstBaseline As Double
        Dim unitSystem As String

        unitSystem = MyUnit.GetUnitSystem(uiApp.ActiveUIDocument.Document)
        elevation = oRuleParameterSet.GetValueDouble("Elevation", 0)
        ' The Offset rule value is negated, so an Offset of 20 is passed as -20 against the
        ' baseline. Both values are converted from the project's unit system to feet in the call.
        offsetAgainstBaseline = oRuleParameterSet.GetValueDouble("Offset", 0) * -1


        For Each row As DataRow In _relatedElements1.Rows
            Try
                Dim space = CType(row("ElementObject"), Autodesk.Revit.DB.SpatialElement)
                ' Spatial elements from other documents are skipped. A row whose object is not a
                ' SpatialElement throws at the cast and is skipped by the empty Catch.
                If Not DocumentUtils.IsActiveUIDocument(_uiApp, space.Document) Then Continue For

                MyBid.AddPlintus(uiApp, space, oFamilySymbol, MyUnit.UserUnitsToFeet(elevation, unitSystem), MyUnit.UserUnitsToFeet(offsetAgainstBaseline, unitSystem), oElementSet, oRuleParameterSet)

            Catch ex As Exception

            End Try

        Next
    End Sub

    ''' <summary>
    ''' Places an instance of the rule's family beside each door, along the door's reversed hand
    ''' direction, offset from the door edge. The instance stays within the spatial element next to
    ''' the door's host wall.
    ''' </summary>
    Private Sub InsetElementsNearDoors_new(ByVal uiApp As UIApplication, oElementSet As StorageClasses.InsertedElementData, oFamilySymbol As FamilySymbol, ByVal oRuleParameterSet As RuleParameters.RuleParameterSet)
        ' Fixed 50 mm clearance, in internal units, that must still fit within the boundary
        ' segment beyond the insertion point.
        Dim OffsetofSEBoundary = MyUnit.CovertToAPI(50, DisplayUnitType.DUT_MILLIMETERS)
        Dim rowsEl As List(Of DataRow) = Nothing
        Try

            ' The family symbol must belong to the active document; otherwise a message is shown
            ' and nothing is placed.
            If Not DocumentUtils.IsActiveUIDocument(uiApp, oFamilySymbol.Document) Then
                UtilitiesVB.ShowMessage("message100")
                Exit Sub
            End If

            rowsEl = GetRows()
            If rowsEl Is Nothing Then Exit Sub

        Catch ex As Exception
            Exit Sub
        End Try

        Dim i As Integer

        For i = 0 To rowsEl.Count - 1
            Try
                Dim row As DataRow = rowsEl(i)
                Dim elm As Element = GetElement(uiApp, row, False)

                If elm Is Nothing Then Continue For
                ' Rows are cast to FamilyInstance and filtered to doors. The host is cast to Wall,
                ' so a non-wall host throws and the row is skipped.
                Dim pickedWindow As FamilyInstance = CType(elm, FamilyInstance)

                If pickedWindow.Category.Id.IntegerValue <> Autodesk.Revit.DB.BuiltInCategory.OST_Doors Then Continue For

                Dim wallHost As Wall = CType(pickedWindow.Host, Wall)
                Dim pointLocation As XYZ = TelveTor.Geometry.LocationUtils.GetLocationPointPoint(pickedWindow)
                Dim elInfo As New ElementInfoCS(pickedWindow, True)
                ' The spatial element found for the door; doors without one are skipped.
                Dim SE As SpatialElement = ElementInfoCS.GetSpatialElement(elInfo, False)

                If SE Is Nothing Then Continue For

                Dim newfunFaminst As FamilyInstance = Nothing

                Dim offset As Double = oRuleParameterSet.GetValueDouble("Offset", 0)
                ' Offset is converted from the project's display length units to internal units.
                offset = MyUnit.CovertToAPI(offset, uiApp.ActiveUIDocument.Document.GetUnits.GetFormatOptions(UnitType.UT_Length).DisplayUnits)


                Dim windowsWidth As Double = 0
                Dim windowsHeight As Double = 0

                RoomWalls.GetWidthAndHeight(pickedWindow, windowsWidth, windowsHeight)

                Dim handToWall As XYZ = Nothing

                Dim handOfWindow As XYZ = Nothing
                Dim windowToSide1 As XYZ
                Dim windowToSide2 As XYZ
                Dim windowToSideIt As XYZ
                Dim SE_side1 As XYZ = Nothing
                Dim SE_side2 As XYZ = Nothing

                ' Boundary segment of the spatial element that lies along the host wall; doors
                ' without one are skipped.
                Dim SEboundLine = RoomWalls.GetBoundaryLineFull(SE, wallHost)
                If SEboundLine Is Nothing Then Continue For

                SE_side1 = New XYZ(TelveTor.Geometry.CurveUtils.GetEndPoint(SEboundLine, 0).X, TelveTor.Geometry.CurveUtils.GetEndPoint(SEboundLine, 0).Y, TelveTor.Geometry.CurveUtils.GetEndPoint(SEboundLine, 0).Z)
                SE_side2 = New XYZ(TelveTor.Geometry.CurveUtils.GetEndPoint(SEboundLine, 1).X, TelveTor.Geometry.CurveUtils.GetEndPoint(SEboundLine, 1).Y, TelveTor.Geometry.CurveUtils.GetEndPoint(SEboundLine, 1).Z)
                handToWall = (SE_side2 - SE_side1).Normalize

                Dim handFlipped As Boolean = True
                If Not handFlipped Then
                    handOfWindow = pickedWindow.HandOrientation.Normalize
                Else
                    handOfWindow = pickedWindow.HandOrientation.Normalize.Multiply(-1)
                End If

                ' The insertion point is half the door width plus the offset away from the door's
                ' location, along the reversed hand direction. Example: a door 3 ft wide with a
                ' 0.5 ft offset puts the point 2 ft from the door location.
                windowToSide1 = pointLocation.Add(handOfWindow.Multiply(windowsWidth / 2 + offset))
                ' The door location projected onto the boundary segment must lie inside the
                ' spatial element; otherwise nothing is created for this door.
                windowToSideIt = TelveTor.Geometry.ProjectionUtils.GetPointProjected(SEboundLine, pointLocation)

                Dim fha = HostUtils.GetFamilyHostingBehavior(oFamilySymbol)

                If SpatialElementUtils.IsPointInSpatialElement(SE, windowToSideIt, True) Then
                    ' A point 50 mm past the insertion point must fall within the boundary
                    ' segment's limits. When it does not, the door is skipped.
                    windowToSide2 = windowToSide1.Add(handOfWindow.Multiply(OffsetofSEBoundary))
                    If TelveTor.Geometry.PointUtils.IsPointInBoundLimits(uiApp.Application, windowToSide2, SEboundLine) = True Then
                        ' Face-hosted families go through InsetElementFace with the Elevation rule
                        ' value. Other families are created hosted on the wall at the spatial
                        ' element's level.
                        If fha = Autodesk.Revit.DB.FamilyHostingBehavior.Face Then

                            Dim faceElevation As Double = oRuleParameterSet.GetValueDouble("Elevation", 0)
                            faceElevation = MyUnit.CovertToAPI(faceElevation, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
                            InsetElementFace(uiApp, oFamilySymbol, wallHost, windowToSide1, SE, faceElevation, SEboundLine, newfunFaminst)
                        Else
                            newfunFaminst = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(windowToSide1, oFamilySymbol, wallHost, LevelUtils.Level(SE), StructuralType.NonStructural)
                        End If
                        Try
                            uiApp.ActiveUIDocument.Document.Regenerate()
                        Catch ex As Exception
                        End Try
                    Else
                        Continue For
                    End If
                End If

                If newfunFaminst IsNot Nothing Then

                    Try
                        ' The phase created is copied from the door; failure to read or set it is
                        ' ignored.
                        Dim createdPhase As Phase = PhaseUtils.GetPhase(pickedWindow)
                        newfunFaminst.Parameter(BuiltInParameter.PHASE_CREATED).Set(createdPhase.Id)
                    Catch ex As Exception
                    End Try

                    DocumentRefreshUtils.RegenerateDocument(uiApp)

                    oElementSet.AddItem(pickedWindow, newfunFaminst)

                    ' For non-face families, the Elevation value is set through the instance
                    ' parameter, converted with that parameter's display units. Face-hosted
                    ' instances received the elevation in InsetElementFace.
                    If fha <> Autodesk.Revit.DB.FamilyHostingBehavior.Face Then
                        Dim ElevationParam As Parameter = newfunFaminst.Parameter(BuiltInParameter.INSTANCE_ELEVATION_PARAM)

                        If ElevationParam IsNot Nothing AndAlso ElevationParam.StorageType = StorageType.Double Then
                            Dim elevation As Double = oRuleParameterSet.GetValueDouble("Elevation", 0)
                            elevation = MyUnit.CovertToAPI(elevation, ElevationParam.DisplayUnitType)
                            ElevationParam.Set(elevation)
                        End If
                    End If

                    DocumentRefreshUtils.RegenerateDocument(uiApp)

                    'code for wall-based
                    If fha = Autodesk.Revit.DB.FamilyHostingBehavior.Wall Then
                        ' Wall-based instances are first passed to FlipIfNeeded with the wall
                        ' width.
                        FlipIfNeeded(newfunFaminst, SE, wallHost.Width)
                    End If

                    Try
                        uiApp.ActiveUIDocument.Document.Regenerate()
                    Catch ex As Exception
                    End Try

                    ' Final orientation check: a point 1 ft along the facing direction must be
                    ' inside the spatial element. If it is not, facing and hand are both flipped
                    ' so the instance faces into it.
                    pointLocation = TelveTor.Geometry.LocationUtils.GetLocationPointPoint(newfunFaminst)
                    Dim pointFaceHand As XYZ = pointLocation + (newfunFaminst.FacingOrientation * 1)

                    If SpatialElementUtils.IsPointInSpatialElement(SE, pointFaceHand, True) Then
                    Else
                        newfunFaminst.flipFacing()
                        newfunFaminst.flipHand()
                    End If
                    Try
                        uiApp.ActiveUIDocument.Document.Regenerate()
                    Catch ex As Exception
                    End Try
                End If

            Catch ex As Exception
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Places an instance of the symbol at a window's or nested panel's location point, hosted on
    ''' its wall. It then sets phase and elevation, records the instance and flips it according to
    ''' the spatial elements on either side. The instance is also returned through
    ''' newFamilyInstance.
    ''' </summary>
    Private Sub InsetUnderWindow2SpatialElement(ByVal uiApp As UIApplication, ByVal oWindows As FamilyInstance, symbol As FamilySymbol, oElementSet As StorageClasses.InsertedElementData, ByVal oRuleParameterSet As RuleParameters.RuleParameterSet, Optional ByRef newFamilyInstance As FamilyInstance = Nothing)

        Dim bool As Boolean
        Try
            Dim wallHost As Autodesk.Revit.DB.Wall = Nothing
            Dim locp As Autodesk.Revit.DB.LocationPoint = Nothing

            ' A generic model inside a super component takes its host wall from the parent
            ' instance and its point from its own location. A window uses its own host and
            ' location.
            If oWindows.Category.Id.IntegerValue = BuiltInCategory.OST_GenericModel AndAlso oWindows.SuperComponent IsNot Nothing Then
                Dim curtainFamily As FamilyInstance = CType(oWindows.SuperComponent, FamilyInstance)

                If curtainFamily IsNot Nothing Then
                    wallHost = CType(curtainFamily.Host, Autodesk.Revit.DB.Wall)
                    locp = oWindows.Location
                End If
            End If

            If oWindows.Category.Id.IntegerValue = BuiltInCategory.OST_Windows Then
                wallHost = oWindows.Host
                locp = oWindows.Location
            End If

            ' Categories other than these two leave wallHost and locp empty and end the method. A
            ' host that is not a wall throws at the cast, and the outer Catch ends the method.
            If wallHost Is Nothing Or locp Is Nothing Then Exit Sub

            bool = False
            Dim spatialElementsList As List(Of SpatialElement) = Nothing

            ' When the wall does not have a single spatial element on both sides, exactly two
            ' different ones set bool so the instance is flipped later; any other count places
            ' nothing.
            If Not HaveSingleSpatialElementOnLocationPoint(oWindows, wallHost.Orientation.Normalize, wallHost.Width, Nothing, spatialElementsList) Then
                'SE different
                If spatialElementsList.Count = 2 Then
                    bool = True
                Else
                    Exit Sub
                End If
            End If


            ' The instance is created at the window's point and level, hosted on the same wall.
            newFamilyInstance = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(locp.Point, symbol, wallHost, LevelUtils.Level(oWindows), StructuralType.NonStructural)

            ' Regeneration errors here and below are ignored so the remaining steps still run.
            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception
            End Try

            Try
                ' The phase created is copied from the window; any failure to read or set it is
                ' ignored.
                Dim createdPhase As Phase = PhaseUtils.GetPhase(oWindows)
                newFamilyInstance.Parameter(BuiltInParameter.PHASE_CREATED).Set(createdPhase.Id)
            Catch ex As Exception
            End Try

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception
            End Try

            oElementSet.AddItem(oWindows, newFamilyInstance)

            Dim ElevationParam As Parameter = newFamilyInstance.Parameter(BuiltInParameter.INSTANCE_ELEVATION_PARAM)

            ' Elevation is applied only when the instance exposes a double elevation parameter,
            ' converted with that parameter's display units.
            If ElevationParam IsNot Nothing AndAlso ElevationParam.StorageType = StorageType.Double Then
                Dim elevation As Double = oRuleParameterSet.GetValueDouble("Elevation", 0)
                elevation = MyUnit.CovertToAPI(elevation, ElevationParam.DisplayUnitType)
                ElevationParam.Set(elevation)
            End If


            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception
            End Try

            ' Two different spatial elements force a flip of facing and hand. Otherwise
            ' NeedFlip4SpatialElement decides from the facing direction and the wall width.
            If bool Then
                newFamilyInstance.flipFacing()
                newFamilyInstance.flipHand()
            Else
                If NeedFlip4SpatialElement(newFamilyInstance, newFamilyInstance.FacingOrientation.Normalize, wallHost.Width) Then
                    newFamilyInstance.flipFacing()
                    newFamilyInstance.flipHand()
                End If
            End If

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try


    End Sub

End Class
