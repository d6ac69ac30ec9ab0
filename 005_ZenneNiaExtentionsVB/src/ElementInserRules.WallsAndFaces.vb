' Places new family instances beside existing wall-hosted instances listed in the rule rows,
' positioning each one against the room or space boundary segment that runs along the source
' instance's host wall. InsetElements2Wall reads the rows from GetRows and resolves each source
' instance, its wall and its spatial element. It then picks the nearby boundary line, shifts the
' point along that line by justification and horizontal offset, and dispatches by host type to a
' face, wall, point, line or ceiling insertion routine. Rows whose element cannot be found go, for
' point hosting, through InsetElements2Wall4SpatialElement, which uses linked-document
' information. After each creation the phase, the offset parameter and related parameters are
' copied, the document is regenerated and the source/new pair is recorded.
Imports Autodesk.Revit.UI
Imports TelveTor.ElementExtentions
Imports ZenneNia.Extentions.InsertElements
Imports Autodesk.Revit.DB
Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Common.Controls
Imports ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.Calculate
Imports ZenneNia.Extentions.Calculate.Heating
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports TelveTor.MepUtils

Partial Public Class ElementInserRules
    Inherits ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

#Region "Inset Elements2Wall Methods"

    ''' <summary>
    ''' For every rule row, finds the source instance, its host wall and its spatial element, and
    ''' inserts oFamilySymbol beside it by the chosen host type. When item is given, its
    ''' RelatedElement replaces the row's element and the loop stops after the first row that
    ''' creates an instance. The ByRef oFamilyInstance and boundaryLine hold the results of the last
    ''' processed row, and documentsInfo is filled lazily so the caller can reuse it.
    ''' </summary>
    Private Sub InsetElements2Wall(ByVal uiApp As Autodesk.Revit.UI.UIApplication, _
                                   ByVal oElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData, _
                                   ByVal oFamilySymbol As Autodesk.Revit.DB.FamilySymbol, _
                                   ByVal HorizontalOffset As Double, _
                                   ByVal elevation As Double, _
                                   ByVal offset As Double, _
                                   ByVal _justification As ZenneNia.Extentions.InsertElements.InsertElements.Justification, _
                                   ByVal elementHostType As ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.HostType, _
                                   ByVal _layoutDirection As ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.LayoutDirection, _
                                   Optional ByVal item As RadiatorParameters.InserRadiatorData = Nothing, _
                                   Optional ByRef oFamilyInstance As Autodesk.Revit.DB.FamilyInstance = Nothing, _
                                   Optional ByRef boundaryLine As Autodesk.Revit.DB.Line = Nothing, _
                                   Optional ByRef documentsInfo As List(Of TelveTor.ElementExtentions.DocumentInfo) = Nothing)
        Dim oRows As List(Of DataRow) = Nothing
        ' One parameter changer, built from _relatedElements1, serves all rows, so every created
        ' instance is handled against the same related-element set.
        Dim oParamValueAssigner As New ParameterChanger(_relatedElements1)
        Dim oNormal As New Autodesk.Revit.DB.XYZ(0, 0, 1)
        ' iSign reverses the horizontal offset for the opposite-side layout; with HorizontalOffset
        ' 0.5 the shift term becomes -0.5 instead of 0.5.
        Dim iSign As Double = 1
        If _layoutDirection = LayoutDirection.ByOppositeSide Then : iSign = -1 : End If
        Try
            ' The whole run is abandoned when the symbol's document is not the active UI document,
            ' and any exception during this setup also ends it without a message.
            If DocumentUtils.IsActiveUIDocument(uiApp, oFamilySymbol.Document) = False Then
                ShowMessage("message100")
                Exit Sub
            End If
            oRows = GetRows()
            If oRows Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try
        ' Each row runs inside its own Try, so an exception in one row, including a failed cast,
        ' only skips that row.
        For i As Integer = 0 To oRows.Count - 1
            Try
                Dim oRow As DataRow = oRows(i)
                Dim oElement As Element = GetElement(uiApp, oRow, False)
                If item IsNot Nothing Then
                    oElement = item.RelatedElement
                End If
                ' An unresolved element triggers a second lookup of the row with the flag set to
                ' True, but only for point hosting; every other host type simply skips the row.
                If oElement Is Nothing Then
                    If elementHostType = HostType.ByPoint Then
                        Dim radi1 As New RadiatorParameters.InserRadiatorData
                        radi1.RelatedElement = GetElement(uiApp, oRow, True)
                        If radi1.RelatedElement Is Nothing = False Then
                            ' The linked-document list is built once, on first need, and written
                            ' back through the ByRef parameter for later rows and callers.
                            If documentsInfo Is Nothing Then
                                documentsInfo = TelveTor.ElementExtentions.DocumentInfo.GetLinkedDocumentsInformation(oFamilySymbol.Document)
                            End If
                            InsetElements2Wall4SpatialElement(uiApp, oElementSet, oFamilySymbol, HorizontalOffset, _
                                              elevation, offset, _justification, elementHostType, _layoutDirection, radi1, _
                                              oFamilyInstance, documentsInfo:=documentsInfo)
                        End If
                    End If
                    Continue For
                End If
                Dim spatialElement1 As SpatialElement
                Dim oFamilyInstance0 As FamilyInstance
                ' CType throws when the element is not a FamilyInstance, which sends the row to
                ' the per-row handler.
                oFamilyInstance0 = CType(oElement, FamilyInstance)
                If oFamilyInstance0.Location Is Nothing Then Continue For
                Dim elemInfo As New ElementInfo(oFamilyInstance0, True)
                If elemInfo Is Nothing Then Continue For
                If elemInfo.LevelObject Is Nothing Then Continue For

                Dim oWall As Wall
                ' A missing host wall skips the row, because every later distance and offset is
                ' measured against this wall.
                oWall = elemInfo.HostElement
                If oWall Is Nothing Then Continue For
                Dim oLocationPoint As LocationPoint
                oLocationPoint = oFamilyInstance0.Location

                spatialElement1 = TelveTor.ElementExtentions.ElementInfoCS.GetSpatialElement(oFamilyInstance0, False)
                If spatialElement1 Is Nothing Then Continue For

                Dim oInsertionPoint As XYZ = LocationUtils.GetLocationPointPoint(spatialElement1)
                Dim inPoint As XYZ
                Dim wallBorderPoint As XYZ
                inPoint = oLocationPoint.Point + oFamilyInstance0.FacingOrientation.Normalize * (oWall.Width + 0.1)
                ' The instance's XY is taken at the spatial element's Z, so the distance to each
                ' boundary line is measured at the level of the room's location point.
                wallBorderPoint = New XYZ(oLocationPoint.Point.X, oLocationPoint.Point.Y, CType(spatialElement1.Location, LocationPoint).Point.Z)

                Dim boundaryCurves As List(Of Curve) = RoomWalls.GetBoundaryCurves(spatialElement1, oWall)

                If boundaryCurves Is Nothing Then Continue For
                If boundaryCurves.Count = 0 Then Continue For
                Dim fDistance As Double
                ' Reset so a row with no matching boundary leaves boundaryLine as Nothing for the
                ' caller.
                boundaryLine = Nothing
                ' Takes the first boundary line whose projection of the instance point lies closer
                ' to wallBorderPoint than the wall's width. With a 0.5 ft wall, a projection 0.3
                ' ft away is chosen and one 0.8 ft away is passed over. A non-line curve makes the
                ' cast throw, and the row is skipped.
                For Each boundaryCurve In boundaryCurves
                    Dim oLine As Autodesk.Revit.DB.Line = CType(boundaryCurve, Autodesk.Revit.DB.Line)
                    Dim oBorderPointProjected As XYZ = ProjectionUtils.GetPointProjected(oLine, oLocationPoint.Point)
                    fDistance = wallBorderPoint.DistanceTo(oBorderPointProjected)
                    If fDistance < oWall.Width Then
                        boundaryLine = oLine
                        Exit For
                    End If
                Next
                If boundaryLine Is Nothing Then Continue For
                Dim newJustification As ZenneNia.Extentions.InsertElements.InsertElements.Justification = _justification
                Dim height As Double = 0
                Dim width As Double = 0
                ' A width below 0.001 forces Center, since there is no half-width to shift by.
                RoomWalls.GetWidthAndHeight(oFamilyInstance0, width, height)
                If width < 0.001 Then newJustification = ZenneNia.Extentions.InsertElements.InsertElements.Justification.Center

                Dim vDirection As XYZ = Nothing

                Dim vNewDirection As XYZ = Nothing

                Dim vNPoint0 As XYZ = New XYZ(CurveUtils.GetEndPoint(boundaryLine, 0).X, CurveUtils.GetEndPoint(boundaryLine, 0).Y, CurveUtils.GetEndPoint(boundaryLine, 0).Z)
                Dim vNPoint1 As XYZ = New XYZ(CurveUtils.GetEndPoint(boundaryLine, 1).X, CurveUtils.GetEndPoint(boundaryLine, 1).Y, CurveUtils.GetEndPoint(boundaryLine, 1).Z)
                ' The line direction runs from endpoint 0 to endpoint 1, and all left/right shifts
                ' are measured along it.
                vDirection = (vNPoint1 - vNPoint0).Normalize
                ' Left shifts along the boundary direction, Right shifts against it, and Center
                ' keeps wallBorderPoint; any other justification skips the row.
                Select Case newJustification
                    Case ZenneNia.Extentions.InsertElements.InsertElements.Justification.Left
                        vNewDirection = vDirection
                    Case ZenneNia.Extentions.InsertElements.InsertElements.Justification.Right
                        vNewDirection = vDirection * -1
                    Case ZenneNia.Extentions.InsertElements.InsertElements.Justification.Center
                        vNewDirection = Nothing
                    Case Else
                        Continue For
                End Select

                Dim inPoint1 As XYZ = Nothing

                If Not vNewDirection Is Nothing Then
                    ' The shift is half the instance width plus the signed horizontal offset; with
                    ' width 2, HorizontalOffset 0.5 and iSign -1 the point moves 1 - 0.5 = 0.5 ft
                    ' along vNewDirection.
                    inPoint1 = wallBorderPoint + vNewDirection * (width / 2 + HorizontalOffset * iSign)
                Else
                    inPoint1 = wallBorderPoint
                End If

                If inPoint1 Is Nothing Then Continue For

                ' Cleared before dispatch so the check after insertion only sees an instance
                ' created for this row.
                oFamilyInstance = Nothing
                If elementHostType = HostType.ByFace Then
                    InsetElementFace(uiApp, oFamilySymbol, oWall, inPoint1, spatialElement1, elevation, boundaryLine, _
                         oFamilyInstance)
                ElseIf elementHostType = HostType.ByWall Then
                    InsetElementWall(uiApp, oFamilySymbol, oWall, inPoint1, oInsertionPoint, elevation, boundaryLine, _
                                        LevelUtils.Level(oFamilyInstance0), _
                                        oFamilyInstance, spatialElement1)
                ElseIf elementHostType = HostType.ByPoint Then
                    InsetElementPoint(uiApp, oFamilySymbol, inPoint1, oFamilyInstance0, oWall, spatialElement1, boundaryLine, offset, _
                                      elevation, oFamilyInstance)
                ElseIf elementHostType = HostType.ByLine Then
                    ' Line hosting builds two points at plus and minus (width/2 +
                    ' HorizontalOffset) along the boundary direction around inPoint1; iSign is not
                    ' applied here. With width 2 and offset 0.5 they lie 1.5 ft on each side.
                    Dim vNewDirection0 As XYZ = inPoint1 + vDirection * (width / 2 + HorizontalOffset)
                    Dim vNewDirection1 As XYZ = inPoint1 + vDirection * (width / 2 + HorizontalOffset) * -1

                    Dim startPoint As XYZ = vNewDirection0
                    Dim endPoint As XYZ = vNewDirection1
                    ' When width/2 + HorizontalOffset is positive, the start-to-end vector points
                    ' opposite vDirection (angle π), so BySameSide keeps the start on the
                    ' +vDirection side and ByOppositeSide swaps the ends. A negative sum gives
                    ' angle 0 and the reverse outcome.
                    Dim vDirection11 As XYZ = (endPoint - startPoint).Normalize
                    Dim fAngle As Double = vDirection11.AngleTo(vDirection)

                    If _layoutDirection = LayoutDirection.BySameSide Then
                        If Math.Abs(fAngle - Math.PI) < 0.001 Then
                        Else
                            startPoint = vNewDirection1
                            endPoint = vNewDirection0
                        End If
                    End If

                    If _layoutDirection = LayoutDirection.ByOppositeSide Then
                        If Math.Abs(fAngle) < 0.001 Then
                        Else
                            startPoint = vNewDirection1
                            endPoint = vNewDirection0
                        End If
                    End If
                    InsetElementLine(uiApp, oFamilySymbol, inPoint1, startPoint, endPoint, oFamilyInstance0, oWall, _
                                      spatialElement1, boundaryLine, offset, elevation, oFamilyInstance)
                Else
                    ' Any host type not matched above is treated as a ceiling insertion.
                    InsetElementCeiling(uiApp, oFamilySymbol, inPoint1, oFamilyInstance0, oWall, _
                                    spatialElement1, boundaryLine, offset, elevation, oFamilyInstance)
                End If

                ' The phase is read from the source instance. Failures while setting it are
                ' ignored.
                If oFamilyInstance Is Nothing = False Then
                    Dim oPhase As Phase
                    Try
                        oPhase = PhaseUtils.GetPhase(oFamilyInstance0)
                        oFamilyInstance.Parameter(BuiltInParameter.PHASE_CREATED).Set(oPhase.Id)
                    Catch ex As Exception

                    End Try
                    ' The offset parameter name is "Offset " followed by the translated host type
                    ' name, so the family must define a parameter with that exact name for the
                    ' value to land.
                    Dim paramOffsetName As String = "Offset " & FamilyInstanceHost.TranslateHostTypesBased(elementHostType)
                    ParameterUtils.SetParameterValue(oFamilyInstance, paramOffsetName, offset)
                    ' Copies parameter values from the source instance to the new one, and the
                    ' flag records that related elements were changed.
                    oParamValueAssigner.Change(oFamilyInstance0, oFamilyInstance, True)
                    _relatedElementsParametersChanged = True
                    Try
                        ' The regeneration runs before the pair is recorded so that the new
                        ' instance's geometry reflects the parameter changes; failures are
                        ' ignored.
                        uiApp.ActiveUIDocument.Document.Regenerate()
                    Catch ex As Exception
                    End Try
                    ' Records the source/new pair in the caller-supplied set, which collects the
                    ' results of the whole run.
                    oElementSet.AddItem(oFamilyInstance0, oFamilyInstance)
                End If
                ' With a single supplied item only one successful insertion is wanted, so the
                ' remaining rows are not visited.
                If item Is Nothing = False Then Exit For
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Point-only variant of the wall insertion, used when the source element was found by the
    ''' alternate lookup and may sit in a linked document. It resolves the wall through the
    ''' instance's host or its super component's host, and finds the spatial element with
    ''' HaveSpatialElementOnLocationPoint. It creates only ByPoint instances, through
    ''' InsetElementPoint2SpatialElement.
    ''' </summary>
    Private Sub InsetElements2Wall4SpatialElement(ByVal uiApp As Autodesk.Revit.UI.UIApplication, _
                                                  ByVal oElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData, _
                                                  ByVal oFamilySymbol As Autodesk.Revit.DB.FamilySymbol, _
                                                  ByVal HorizontalOffset As Double, _
                                                  ByVal elevation As Double, _
                                                  ByVal offset As Double, _
                                                  ByVal _justification As ZenneNia.Extentions.InsertElements.InsertElements.Justification, _
                                                  ByVal elementHostType As ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.HostType, _
                                                  ByVal _layoutDirection As ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.LayoutDirection, _
                                                  Optional ByVal item As RadiatorParameters.InserRadiatorData = Nothing, _
                                                  Optional ByRef oFamilyInstance As Autodesk.Revit.DB.FamilyInstance = Nothing, _
                                                  Optional ByRef boundaryLine As Autodesk.Revit.DB.Line = Nothing, _
                                                  Optional ByVal documentsInfo As List(Of TelveTor.ElementExtentions.DocumentInfo) = Nothing)

        Dim oRows As List(Of DataRow) = Nothing
        Dim oParamValueAssigner As New ParameterChanger(_relatedElements1)
        Dim oNormal As New Autodesk.Revit.DB.XYZ(0, 0, 1)
        Dim iSign As Double = 1
        ' As in InsetElements2Wall, the sign flips the horizontal offset for the opposite-side
        ' layout.
        If _layoutDirection = LayoutDirection.ByOppositeSide Then : iSign = -1 : End If
        Try
            If DocumentUtils.IsActiveUIDocument(uiApp, oFamilySymbol.Document) = False Then
                ShowMessage("message100")
                Exit Sub
            End If
            oRows = GetRows()
            If oRows Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try
        ' Each row is guarded on its own, so one failing row does not stop the others.
        For i As Integer = 0 To oRows.Count - 1
            Try
                Dim oRow As DataRow = oRows(i)
                Dim oElement As Element = GetElement(uiApp, oRow, False)
                If item IsNot Nothing Then
                    oElement = item.RelatedElement
                End If
                If oElement Is Nothing Then
                    Continue For
                End If

                Dim oFamilyInstance0 As FamilyInstance
                oFamilyInstance0 = CType(oElement, FamilyInstance)
                If oFamilyInstance0.Location Is Nothing Then Continue For
                ' The linked-document list is passed in so element information can be resolved for
                ' instances outside the active document.
                Dim elemInfo As New ElementInfo(oFamilyInstance0, True, Nothing, documentsInfo)
                If elemInfo Is Nothing Then Continue For
                If elemInfo.LevelObject Is Nothing Then Continue For

                Dim ohost As FamilyInstance
                Dim oWall As Wall = Nothing
                ' The wall is found by category: for one category id it is the instance's direct
                ' host, and for the other it is the host of the instance's super component. For
                ' any other category oWall stays Nothing, and the Orientation access below throws,
                ' skipping the row.
                If oFamilyInstance0.Category.Id.IntegerValue = -2000014 Then
                    oWall = oFamilyInstance0.Host
                ElseIf oFamilyInstance0.Category.Id.IntegerValue = -2000151 Then
                    ohost = oFamilyInstance0.SuperComponent
                    oWall = ohost.Host
                End If

                Dim oRoomPoint As LocationPoint

                Dim oSpatialElement As SpatialElement = Nothing
                ' The point comes from the DocumentInfo helper with documentsInfo, not from the
                ' instance's own Location.
                Dim elementPoint As XYZ = TelveTor.ElementExtentions.DocumentInfo.GetLocationPointPoint(oFamilyInstance0, documentsInfo)


                Dim elementDirection As XYZ = oWall.Orientation.Normalize
                Dim elementWidth As Double = oWall.Width

                ' The spatial element is filled through the ByRef argument, using the wall's
                ' orientation and width around the instance point; the row is skipped when none is
                ' found.
                If Not HaveSpatialElementOnLocationPoint(oFamilyInstance0, elementDirection, elementWidth, oRow, oSpatialElement, documentsInfo) Then Continue For

                oRoomPoint = oSpatialElement.Location
                Dim oInsertionPoint As XYZ = oRoomPoint.Point
                Dim inPoint As XYZ
                Dim wallBorderPoint As XYZ
                inPoint = elementPoint + oFamilyInstance0.FacingOrientation.Normalize * (oWall.Width + 0.1)
                ' XY from the instance point and Z from the spatial element, matching the
                ' measurement used in InsetElements2Wall.
                wallBorderPoint = New XYZ(elementPoint.X, elementPoint.Y, CType(oSpatialElement.Location, LocationPoint).Point.Z)
                Dim boundaryCurves As List(Of Curve)
                boundaryCurves = Nothing
                ' Boundary curves are filtered by the wall only when the instance lives in the
                ' active document; otherwise every boundary curve of the spatial element is
                ' searched.
                If DocumentUtils.IsActiveUIDocument(uiApp.ActiveUIDocument.Document, oFamilyInstance0.Document) Then
                    boundaryCurves = RoomWalls.GetBoundaryCurves(oSpatialElement, oWall)
                Else
                    boundaryCurves = RoomWalls.GetBoundaryCurves(oSpatialElement)
                End If

                If boundaryCurves Is Nothing Then Continue For
                If boundaryCurves.Count = 0 Then Continue For
                Dim fDistance As Double
                boundaryLine = Nothing
                ' Same first-match rule: the first line whose projection of elementPoint is within
                ' one wall width of wallBorderPoint.
                For Each boundaryCurve In boundaryCurves
                    Dim oLine As Autodesk.Revit.DB.Line = CType(boundaryCurve, Autodesk.Revit.DB.Line)
                    Dim oBorderPointProjected As XYZ = ProjectionUtils.GetPointProjected(oLine, elementPoint)
                    fDistance = wallBorderPoint.DistanceTo(oBorderPointProjected)
                    If fDistance < oWall.Width Then
                        boundaryLine = oLine
                        Exit For
                    End If
                Next
                If boundaryLine Is Nothing Then Continue For
                Dim newJustification As ZenneNia.Extentions.InsertElements.InsertElements.Justification = _justification
                Dim height As Double = 0
                Dim width As Double = 0
                RoomWalls.GetWidthAndHeight(oFamilyInstance0, width, height)
                ' A zero-width instance is centred, because no half-width shift is possible.
                If width < 0.001 Then newJustification = ZenneNia.Extentions.InsertElements.InsertElements.Justification.Center

                Dim vDirection As XYZ = Nothing

                Dim vNewDirection As XYZ = Nothing

                Dim vNPoint0 As XYZ = New XYZ(CurveUtils.GetEndPoint(boundaryLine, 0).X, _
                                              CurveUtils.GetEndPoint(boundaryLine, 0).Y, _
                                              CurveUtils.GetEndPoint(boundaryLine, 0).Z)
                Dim vNPoint1 As XYZ = New XYZ(CurveUtils.GetEndPoint(boundaryLine, 1).X, _
                                              CurveUtils.GetEndPoint(boundaryLine, 1).Y, _
                                              CurveUtils.GetEndPoint(boundaryLine, 1).Z)
                vDirection = (vNPoint1 - vNPoint0).Normalize
                ' Left and Right shift along and against the boundary direction, Center keeps the
                ' border point, and an unknown value skips the row.
                Select Case newJustification
                    Case ZenneNia.Extentions.InsertElements.InsertElements.Justification.Left
                        vNewDirection = vDirection
                    Case ZenneNia.Extentions.InsertElements.InsertElements.Justification.Right
                        vNewDirection = vDirection * -1
                    Case ZenneNia.Extentions.InsertElements.InsertElements.Justification.Center
                        vNewDirection = Nothing
                    Case Else
                        Continue For
                End Select

                Dim inPoint1 As XYZ = Nothing

                If Not vNewDirection Is Nothing Then
                    ' Example: width 1.2, HorizontalOffset 0.3, iSign 1 gives a shift of 0.6 + 0.3
                    ' = 0.9 ft.
                    inPoint1 = wallBorderPoint + vNewDirection * (width / 2 + HorizontalOffset * iSign)
                Else
                    inPoint1 = wallBorderPoint
                End If

                If inPoint1 Is Nothing Then Continue For

                ' Cleared so the result check below reflects only this row.
                oFamilyInstance = Nothing
                ' Only the ByPoint host type creates an instance in this routine; every other type
                ' leaves oFamilyInstance as Nothing and nothing is recorded.
                If elementHostType <> HostType.ByFace AndAlso elementHostType = HostType.ByPoint Then
                    InsetElementPoint2SpatialElement(uiApp, oFamilySymbol, inPoint1, oFamilyInstance0, oWall, _
                                              oSpatialElement, boundaryLine, offset, elevation, oFamilyInstance)

                End If

                If oFamilyInstance Is Nothing = False Then
                    Dim oPhase As Phase
                    Try
                        oPhase = PhaseUtils.GetPhase(oFamilyInstance0)
                        oFamilyInstance.Parameter(BuiltInParameter.PHASE_CREATED).Set(oPhase.Id)
                    Catch ex As Exception

                    End Try
                    Dim paramOffsetName As String = "Offset " & FamilyInstanceHost.TranslateHostTypesBased(elementHostType)
                    ParameterUtils.SetParameterValue(oFamilyInstance, paramOffsetName, offset)

                    ' Parameters are copied only when the new and source instances share a
                    ' document.
                    If DocumentUtils.IsActiveUIDocument(oFamilyInstance.Document, oFamilyInstance0.Document) Then
                        oParamValueAssigner.Change(oFamilyInstance0, oFamilyInstance, True)
                        _relatedElementsParametersChanged = True
                    End If
                    Try
                        uiApp.ActiveUIDocument.Document.Regenerate()
                    Catch ex As Exception
                    End Try
                    oElementSet.AddItem(oFamilyInstance0, oFamilyInstance)
                End If
                ' A supplied item limits the run to one insertion.
                If item Is Nothing = False Then Exit For
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Finds the face of hostWall that borders the given room and hosts the new instance on it. A
    ''' ray from the insertion point, raised by elevation, runs along the wall orientation, and the
    ''' first intersection whose spatial element (in the wall's phase) has the room's UniqueId
    ''' decides the point and face. Nothing is created when no intersection qualifies or the
    ''' sub-transaction fails to start.
    ''' </summary>
    Private Sub InsetElementFace(ByVal uiApp As Autodesk.Revit.UI.UIApplication, _
                               ByVal oFamilySymbol As Autodesk.Revit.DB.FamilySymbol, _
                               ByVal hostWall As Autodesk.Revit.DB.Wall, _
                               ByVal oInsertionPoint As Autodesk.Revit.DB.XYZ, _
                               ByVal room As Autodesk.Revit.DB.SpatialElement, _
                               ByVal elevation As Double,
                               ByVal boundaryLine As Autodesk.Revit.DB.Line, _
                               ByRef oFamilyInstance As Autodesk.Revit.DB.FamilyInstance)

        Dim dist As Double
        Dim oFace As Autodesk.Revit.DB.Face = Nothing
        Dim wallFaces As List(Of Autodesk.Revit.DB.Face)
        Dim oRay As Autodesk.Revit.DB.Line = LineUtils.NewLineUnbound( _
                            New Autodesk.Revit.DB.XYZ( _
                                    oInsertionPoint.X, _
                                    oInsertionPoint.Y, _
                                    oInsertionPoint.Z + elevation), hostWall.Orientation)
        wallFaces = Nothing
        Dim interesectionPoints As List(Of Autodesk.Revit.DB.XYZ)
        ' wallFaces is filled by the call and is index-aligned with the returned points, so
        ' wallFaces(n) is the face hit at interesectionPoints(n).
        interesectionPoints = TelveTor.Geometry.IntersectionUtils.GetIntersections(oRay, hostWall, wallFaces)
        dist = Double.MaxValue
        For n As Integer = 0 To interesectionPoints.Count - 1
            Dim wallPhase As Phase = PhaseUtils.GetPhase(hostWall)
            Dim elemRoom As SpatialElement = _
              SpatialElementUtils.GetSpatialElementAtPoint(uiApp.ActiveUIDocument.Document, _
                                                           wallPhase, interesectionPoints(n), False)
            If elemRoom Is Nothing = False Then
                ' Rooms are matched by UniqueId, so the face chosen is the one on the target
                ' room's side of the wall.
                If elemRoom.UniqueId = room.UniqueId Then
                    oInsertionPoint = interesectionPoints(n)
                    oFace = wallFaces.Item(n)
                    Exit For
                End If
            End If
        Next
        If oFace Is Nothing = False Then
            ' Creation runs in a sub-transaction, and the open transaction is handed to
            ' CheckIfInBoundery, which receives responsibility for ending it.
            Dim trans As New Autodesk.Revit.DB.SubTransaction(uiApp.ActiveUIDocument.Document)
            If trans.Start = Autodesk.Revit.DB.TransactionStatus.Started Then
                oFamilyInstance = _
                    InsetElementFace(uiApp, oInsertionPoint, oFace, oFamilySymbol)
                CheckIfInBoundery(uiApp, trans, oFamilyInstance, boundaryLine)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hosts a new instance directly on hostWall at hostLevel. The point is the intersection, along
    ''' a ray in the wall orientation, that lies closest to the spatial element's location. After
    ''' creation the instance is flipped toward the room when NeedFlip says so, and the result is
    ''' checked against the boundary line inside a sub-transaction.
    ''' </summary>
    Private Sub InsetElementWall(ByVal uiApp As Autodesk.Revit.UI.UIApplication, _
                                 ByVal oFamilySymbol As Autodesk.Revit.DB.FamilySymbol, _
                                 ByVal hostWall As Autodesk.Revit.DB.Wall, _
                                 ByVal oInsertionPoint As Autodesk.Revit.DB.XYZ, _
                                 ByVal roomPoint As Autodesk.Revit.DB.XYZ, _
                                 ByVal elevation As Double,
                                 ByVal boundaryLine As Autodesk.Revit.DB.Line, _
                            ByVal hostLevel As Autodesk.Revit.DB.Level, _
                            ByRef newFamilyInstance As Autodesk.Revit.DB.FamilyInstance, _
                            ByVal roomElement As Autodesk.Revit.DB.SpatialElement)

        Dim dist As Double
        Dim oFace As Autodesk.Revit.DB.Face = Nothing
        Dim wallFaces As List(Of Autodesk.Revit.DB.Face)
        Dim oRay As Autodesk.Revit.DB.Line = LineUtils.NewLineUnbound( _
                            New Autodesk.Revit.DB.XYZ( _
                                    oInsertionPoint.X, _
                                    oInsertionPoint.Y, _
                                    oInsertionPoint.Z + elevation), hostWall.Orientation)
        wallFaces = Nothing
        Dim interesectionPoints As List(Of Autodesk.Revit.DB.XYZ)
        interesectionPoints = TelveTor.Geometry.IntersectionUtils.GetIntersections(oRay, hostWall, wallFaces)
        dist = Double.MaxValue
        ' Keeps the nearest intersection to roomPoint; with hits 0.2 ft and 0.7 ft away, the 0.2
        ' ft point and its face are used, which places the instance on the wall side facing the
        ' room.
        For n As Integer = 0 To interesectionPoints.Count - 1
            Dim d0 As Double = roomPoint.DistanceTo(interesectionPoints(n))
            If d0 < dist Then
                dist = d0
                oInsertionPoint = interesectionPoints(n)
                oFace = wallFaces.Item(n)
            End If
        Next
        If oFace Is Nothing = False Then
            Dim trans As New Autodesk.Revit.DB.SubTransaction(uiApp.ActiveUIDocument.Document)
            If trans.Start = Autodesk.Revit.DB.TransactionStatus.Started Then
                ' The instance is created on the wall itself rather than on a face, with the level
                ' taken from the source instance.
                newFamilyInstance = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(oInsertionPoint, _
                                    oFamilySymbol, hostWall, hostLevel, _
                                    Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                Try
                    ' Regenerating first makes FacingOrientation reflect the placed instance
                    ' before NeedFlip tests it.
                    uiApp.ActiveUIDocument.Document.Regenerate()

                Catch ex As Exception
                End Try

                ' Facing and hand are flipped together when the instance faces away from
                ' roomElement, which keeps its handedness consistent after turning.
                If NeedFlip(newFamilyInstance, newFamilyInstance.FacingOrientation.Normalize, hostWall.Width, roomElement) Then
                    newFamilyInstance.flipFacing()
                    newFamilyInstance.flipHand()
                End If
                Try
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception

                End Try
                ' The open sub-transaction is passed on so the boundary check decides the outcome
                ' of the insertion.
                CheckIfInBoundery(uiApp, trans, newFamilyInstance, boundaryLine)
            End If
        End If
    End Sub

#End Region

End Class
