' Places or retypes radiators under selected windows, then fills in their calculated values and
' aligns them. The main routine turns grid rows into a window list and builds a RadiatorParameters
' object that holds linked-document information and persistence. Its GetData supplies one decision
' per entry. Each entry either places a new radiator through a wall-based or spatial insertion, or
' retypes an existing one. Values are then written and MoveRadiator shifts the radiator for left
' or right justification. The Rotate overloads, InsetElementPointFace and GetInsertionData are
' geometric helpers that align instances or find faces and points on a related element.
Imports ZenneNia.Extentions.Calculate.Heating
Imports ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
Imports ZenneNia.Extentions.Common.Persistence
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports ZenneNia.Extentions.InsertElements.ByCategory
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.UnitUtilities
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementExtentions.StorageClasses
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

Partial Public Class ElementInserRules
    Inherits ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

    ''' <summary>
    ''' Places new radiators, or retypes those already found, for the selected window rows. It
    ''' then sets their calculated values and justifies them. It returns silently when project
    ''' information is inaccessible or display units are not metric. It shows a message when the
    ''' document is not the active one. Any exception outside the per-item Try ends the run,
    ''' still saves persistence and shows the error.
    ''' </summary>
    Private Sub InsetElementsUnderWindowsPower_new1(ByVal uiApp As UIApplication,
                                               ByVal oElementSet As InsertedElementData,
                                               ByVal oFamilySymbol As FamilySymbol,
                                               ByVal oRuleParameterSet As RuleParameterSet _
                                               , ByVal oHostType As String)

        ' Declared outside the Try so the Catch can still save whatever persistence data was
        ' attached before the failure.
        Dim rp As RadiatorParameters = Nothing
        Try
            If Not GlobalErrorHandler.IsProjectInformationAccesibile(oFamilySymbol.Document, True) Then _
                Return

            ' -1 means no host type was given. It selects the wall-based branch at Case -1 and
            ' turns off the per-window document check below.
            Dim eHostType As HostType = -1
            If Not String.IsNullOrEmpty(oHostType) Then eHostType = TranslateHostTypeName(oHostType)

            Dim advancedSetting As Boolean = True

            ' Stays 0 unless a MinimalWidth rule value enables the advanced setting, and it is
            ' passed to MoveRadiator as the extra shift past the window edge.
            Dim dl_from As Double
            Dim relativeCoordinatesEnabled As Boolean = False

            If Not DocumentUtils.IsActiveUIDocument(uiApp, oFamilySymbol.Document) _
            Then
                UtilitiesVB.ShowMessage("message100")

                Return
            End If

            If oFamilySymbol.Document.DisplayUnitSystem <> DisplayUnit.METRIC Then

                Return
            End If

            ' Each row's "ElementObject" cell must hold a FamilyInstance, because the CType throws
            ' otherwise and the outer Catch ends the run with an error dialog.
            Dim rows = GetRows()
            Dim windows = New List(Of Element)()
            For Each oRow In rows
                Dim oWindow = CType(oRow("ElementObject"), FamilyInstance)

                ' The check only applies when a host type is given. The first window whose
                ' document fails it stops the whole run, while with no host type such windows are
                ' still collected.
                If Not DocumentUtils.IsActiveUIDocument(oFamilySymbol.Document, oWindow.Document) _
                 AndAlso eHostType <> -1 _
                Then

                    UtilitiesVB.ShowMessage("message001")

                    Return
                End If

                RadiatorParameters.AddWindow(windows, oWindow)
            Next

            ' Built on the active document, not on the symbol's document, and the same object
            ' collects every item's persistence entry down to the final Serialize.
            rp = New RadiatorParameters(uiApp.ActiveUIDocument.Document)

            Dim oDocumentInfo As List(Of DocumentInfo) = DocumentInfo.GetLinkedDocumentsInformation(oFamilySymbol.Document)
            rp.LinkedDocumentInformationData = oDocumentInfo

            rp.JustPower = True

            ' Persistence is loaded for the active document and its links, and stored positions
            ' are corrected, before GetData runs.
            rp.InsertedRadiatorDataPersistenceData = _
                InsertedRadiatorDataPersistence2.Init(uiApp.ActiveUIDocument.Document, oDocumentInfo, True)

            rp.InsertedRadiatorDataPersistenceData. _
     CorrectRadiatorsPositions()

            Dim insertedRadiatorData As List(Of RadiatorParameters.InserRadiatorData) = Nothing

            Dim powerParamName As String = oRuleParameterSet.GetValueString("PowerParameter")

            rp.Power_ParameterName = powerParamName

            ' The default of -100 makes a missing MinimalWidth read as negative, which keeps the
            ' advanced setting off and leaves dl_from at 0.
            Dim MinimalRadiatorWidthPercent = oRuleParameterSet.GetValueDouble("MinimalWidth", -100)

            advancedSetting = True

            If MinimalRadiatorWidthPercent < 0 Then
                advancedSetting = False
            Else
                Dim value As Double = oRuleParameterSet.GetValueDouble("SEExtension", 0)

                Dim sJustification As String = oRuleParameterSet.GetValueString("Justification")

                ' The extension is converted to internal length units and doubled with a negative
                ' sign. For example, a converted value of 0.1 gives a delta of -0.2.
                dl_from = MyUnit.CovertToAPI( _
                    value, uiApp.ActiveUIDocument.Document, Autodesk.Revit.DB.UnitType.UT_Length)

                rp.MinimalRadiatorWidthPercent_Delta = dl_from * 2 * -1

                rp.MinimalRadiatorWidthPercent = MinimalRadiatorWidthPercent

            End If

            Dim rpTest = New RadiatorParameters(uiApp.ActiveUIDocument.Document)
            ' With no rows, windows(0) throws. The outer Catch then ends the run, saves
            ' persistence and shows the error.
            If rpTest.IsRadiator(oFamilySymbol, windows(0)) Then
                ' When the symbol counts as a radiator for the first window, the default power
                ' parameter name replaces the rule's own. The replacement is also written back
                ' into the rule set, so the XML serialized for each item records it. JustPower
                ' false enables the flow and pressure-drop writes below.
                rp.Power_ParameterName = RadiatorParameters.Power_ParameterName_Default

                oRuleParameterSet.GetRuleParameter("PowerParameter").ValueString =
                     RadiatorParameters.Power_ParameterName_Default

                rp.JustPower = False
            End If

            ' The same flag is passed for both advanced options. An item with an empty
            ' FoundRadiatorUid needs a new radiator, and any other item points to an existing one.
            insertedRadiatorData = rp.GetData(oFamilySymbol, windows, advancedSetting, advancedSetting)


            ' Copies parameters from each window to its radiator inside the per-item Try, and
            ' marks the class-level flag once a change has been attempted.
            Dim oParameterChanger = New ParameterChanger(Me._relatedElements1)

            For Each item As RadiatorParameters.InserRadiatorData In insertedRadiatorData
                Dim oRadiator As FamilyInstance = Nothing
                If (String.IsNullOrEmpty(item.FoundRadiatorUid)) Then

                    ' Any host type other than -1 or Spatial places nothing, so oRadiator stays
                    ' Nothing and failures in the per-item Try below are swallowed.
                    Select Case eHostType
                        Case -1

                            Dim dblSEExtension As Double = oRuleParameterSet.GetValueDouble("SEExtension", 0)
                            Dim dblElevation As Double = oRuleParameterSet.GetValueDouble("Elevation", 0)

                            Dim dblOffset As Double = oRuleParameterSet.GetValueDouble("Offset", 0)

                            Dim eJustification As Justification
                            Dim sJustification As String = oRuleParameterSet.GetValueString("Justification")
                            Dim sLayoutDirection As String = oRuleParameterSet.GetValueString("LayoutDirection")

                            ' The rule's justification is read but placement is always centred
                            ' here. Left and right are applied afterwards by MoveRadiator.
                            eJustification = Justification.center

                            Dim dblExtension As Double = MyUnit.CovertToAPI(dblSEExtension, uiApp.ActiveUIDocument.Document, Autodesk.Revit.DB.UnitType.UT_Length)
                            Dim dblElevationFT As Double = MyUnit.CovertToAPI(dblElevation, uiApp.ActiveUIDocument.Document, Autodesk.Revit.DB.UnitType.UT_Length)
                            Dim dblOffsetFT As Double = MyUnit.CovertToAPI(dblOffset, uiApp.ActiveUIDocument.Document, Autodesk.Revit.DB.UnitType.UT_Length)

                            ' LayoutDirection is stored as an integer string. A non-numeric value
                            ' makes CInt throw, which ends the whole run through the outer Catch.
                            Dim layoutDirectionEnum As LayoutDirection = CInt(sLayoutDirection)
                            Dim hostSpacialElement As Line = Nothing
                            ' The helper returns the new radiator and the boundary line it was
                            ' placed on through its ByRef arguments, and these are needed by the
                            ' rotation that follows.
                            InsetElements2Wall4SpatialElement(uiApp,
                               oElementSet,
                                   item.FamilySymbol,
                                   dblExtension,
                                   dblElevationFT,
                                   dblOffsetFT,
                                   eJustification,
                                   -1,
                                   layoutDirectionEnum, item, oRadiator, hostSpacialElement, oDocumentInfo
                                  )

                            ' The first regeneration makes the new instance's geometry current
                            ' before the half turn (-π) about its location line. The second lets
                            ' later parameter and move steps see the turned instance. This uses
                            ' the class field _uiApp, not the uiApp parameter.
                            DocumentRefreshUtils.RegenerateDocument(uiApp)
                            TransformationUtils.RotateFamilyInstanceAlongLocationLineAndHandOrientation(_uiApp, hostSpacialElement, oRadiator, -Math.PI)
                            DocumentRefreshUtils. _
                                 RegenerateDocument(uiApp)

                        Case HostType.Spatial
                            InsetUnderWindow2SpatialElement(uiApp,
                                item.RelatedElement,
                                    item.FamilySymbol,
                                    oElementSet,
                                    oRuleParameterSet,
                                    oRadiator
                                                           )

                        Case Else

                    End Select
                Else
                    ' An existing radiator is looked up by unique id in the active document and
                    ' switched to the item's symbol. If the lookup returns Nothing, no retype
                    ' happens.
                    oRadiator = CType( _
                        CollectorUtils.GetElement(uiApp.ActiveUIDocument. _
                                                      Document, item.FoundRadiatorUid), FamilyInstance)

                    If (oRadiator IsNot Nothing) Then _
                        ElementInfoUtils.ChangeTypeId(oRadiator, item.FamilySymbol.Id)

                    DocumentRefreshUtils.RegenerateDocument(uiApp.ActiveUIDocument.Document)

                End If

                ' Any failure here skips only the rest of this item. Entries already added to
                ' persistence stay and are saved at the end.
                Try
                    Dim _rp2 = New RadiatorParameters(oRadiator, True)

                    If oParameterChanger IsNot Nothing Then
                        oParameterChanger.Change(item.RelatedElement, oRadiator, True)
                        _relatedElementsParametersChanged = True
                    End If

                    ' The full rule set is serialized for every item and stored with the radiator
                    ' and its window, so each persisted radiator carries the rules it was placed
                    ' with.
                    Dim sSerializedRuleParameters As String = Serializer.SerializeXml(oRuleParameterSet)

                    rp.AddInsertedRadiatorData(oRadiator, item.RelatedElement,
                                               sSerializedRuleParameters)
                    Dim Flow As Double

                    ' Each parameter write has its own Try, so a family missing one parameter
                    ' still receives the others. If GetFlow itself throws, the per-item Try skips
                    ' the remaining steps, MoveRadiator included.
                    If rp.JustPower = False Then

                        Flow = _rp2.GetFlow(item.RecalculatedPower)

                        Try
                            ParameterUtils.SetParameterValue(
                                              oRadiator,
     ZenneNia.Extentions.Calculate.Heating.RadiatorParameters.FactorTC_ParameterName,
                                              item. _
                                    FactorTC)
                        Catch
                        End Try

                        Try
                            ParameterUtils.SetParameterValue(
                                           oRadiator,
           ZenneNia.Extentions.Calculate.Heating.RadiatorParameters.Flow_ParameterName,
                                           Flow)

                            Try
                                uiApp.ActiveUIDocument.Document.Regenerate()
                            Catch ex As Exception

                            End Try
                        Catch
                        End Try

                        ' Both pressure drops use the Flow value held in memory, so they are still
                        ' written when setting the Flow parameter failed.
                        Try
                            Dim PressureDropR = _rp2.GetPressureDropR(Flow)
                            ParameterUtils.SetParameterValue(
                                              oRadiator,
            ZenneNia.Extentions.Calculate.Heating.RadiatorParameters.PressureDropR_ParameterName,
                                              PressureDropR)
                        Catch
                        End Try

                        Try
                            Dim PressureDropV = _rp2.GetPressureDropV(Flow)
                            ParameterUtils.SetParameterValue(
     oRadiator,
     ZenneNia.Extentions.Calculate.Heating.RadiatorParameters.PressureDropV_ParameterName,
                                              PressureDropV)
                        Catch
                        End Try

                        Try

                            uiApp.ActiveUIDocument.Document.Regenerate()
                        Catch
                        End Try
                    End If

                    ' Runs for every item, including JustPower ones. With the advanced setting
                    ' off, dl_from is 0 and the radiator edge is aligned exactly to the window
                    ' edge.
                    MoveRadiator(oRuleParameterSet, oRadiator, item, dl_from)

                Catch
                End Try

            Next

            ' Saved once after all items. The cast shows the persistence object is used through
            ' its ProjectInfoPersistence base.
            CType(rp.InsertedRadiatorDataPersistenceData, ProjectInfoPersistence).Serialize(False)


        Catch ex As Exception
            ' The save is wrapped separately so that a failing save cannot hide the original error
            ' shown in the dialog.
            Try
                If rp IsNot Nothing AndAlso rp.InsertedRadiatorDataPersistenceData IsNot Nothing Then _
                    CType(rp.InsertedRadiatorDataPersistenceData, ProjectInfoPersistence).Serialize(False)
            Catch
            End Try
            TaskDialog.Show("Radiators", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Only left or right justification moves the radiator, and only when the nearest boundary of
    ''' its spatial element is a straight line. Point2 lies half the window's r value from the
    ''' radiator location along the wall. Point1 is the radiator's bounding-box point on that line
    ''' nearest Point2, and the radiator is shifted so Point1 lands at Point2 plus the extension.
    ''' Example: location (0,0,0), direction (1,0,0), r 4, see 0.1, nearest box point (1.5,0,0) give
    ''' Point2 (2,0,0), p (2.1,0,0) and a move of (0.6,0,0).
    ''' </summary>
    Private Sub MoveRadiator(ByVal oRuleParameterSet As RuleParameterSet, ByVal radiator As FamilyInstance, ByVal item As RadiatorParameters.InserRadiatorData, ByVal see As Double)
        Try
            Dim sJustification As String = oRuleParameterSet.GetValueString("Justification")

            ' Justification is stored as an integer string. A non-numeric value throws and is
            ' swallowed, leaving the radiator unmoved.
            Dim eJustification As Justification = CInt(sJustification)

            If eJustification = Justification.left Or eJustification = Justification.right Then
                ' Regenerates first so the location and bounding box reflect the earlier retype,
                ' rotation and parameter changes.
                DocumentRefreshUtils.RegenerateDocument(_uiApp.ActiveUIDocument.Document)

                Dim ElementInfo As ElementInfoCS = New ElementInfoCS(radiator, True)
                Dim oSpatialElement = ElementInfoCS.GetSpatialElement(ElementInfo, False)

                Dim center As XYZ = LocationUtils.GetLocationPointPoint(radiator)

                Dim oCurve As Curve = RoomWalls.GetBoundaryCurveAtPointNearest(oSpatialElement, center)
                If TypeOf oCurve Is Line Then
                    Dim r As Double
                    Dim dy As Double

                    Dim oLine As Line = CType(oCurve, Line)

                    Dim v = VectorUtils.GetVectorOfCurve(oLine)
                    ' Right justification measures from the opposite edge, so the wall direction
                    ' is reversed.
                    If eJustification = Justification.right Then
                        v = v.Negate()

                    End If

                    Dim oDirectionLine = LineUtils.NewLineUnbound(center, v)
                    Dim window As FamilyInstance = Nothing

                    window = CType(item.RelatedElement, FamilyInstance)

                    ' Fills r and dy by reference. Only r is used, as the window's extent along
                    ' the wall.
                    RoomWalls.GetWidthAndHeight(window, r, dy)

                    Dim DerectionPoint1 = BoundingBoxUtils.GetBoundingBoxPointsOnCurve(radiator, oDirectionLine)

                    Dim Point2 As XYZ = center + v * r / 2

                    ' If no bounding-box point lies on the line, point1 is Nothing, the
                    ' subtraction below throws, and the Catch leaves the radiator where it was.
                    Dim point1 = (From q As XYZ In DerectionPoint1
                                  Select PointOnCurve = q, Distance = q.DistanceTo(Point2)
                                  Order By Distance
                                  Select PointOnCurve).FirstOrDefault()


                    Dim p = Point2 + v * see

                    Dim translation1 = p - point1


                    TransformationUtils.MoveElement(radiator, translation1, True)

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns familyInstance about a vertical axis through its location point so it lines up with
    ''' relatedElement. For a family instance it compares the two facing orientations. For a
    ''' straight line-based element it compares the instance's hand orientation with the line
    ''' direction. A positive angle argument is applied as given instead of the measured angle.
    ''' Unsupported elements, non-point locations and all failures leave the instance unchanged, and
    ''' the document is still regenerated at the end.
    ''' </summary>
    Private Sub Rotate(ByVal uiApp As UIApplication, ByVal relatedElement As Element, ByVal familyInstance As FamilyInstance, Optional ByVal angle As Double = 0, Optional ByVal calibrateVertical As Boolean = False)

        Try
            Dim bFound As [Boolean] = False
            If familyInstance Is Nothing Then Return

            Dim locationPoint As LocationPoint = Nothing



            If TypeOf familyInstance.Location Is LocationPoint Then
                locationPoint = DirectCast(familyInstance.Location, LocationPoint)

            Else
                Return

            End If

            Dim p As XYZ = locationPoint.Point
            ' A copy of the starting point is kept so the position can be restored if the tilt
            ' correction below shifts the instance.
            Dim oInitialPosition As New XYZ(p.X, p.Y, p.Z)

            Dim vecZ As New XYZ(0, 0, 1)
            Dim vecX As XYZ = Nothing

            Dim windowLine As XYZ = familyInstance.FacingOrientation.Normalize()

            If TypeOf relatedElement Is FamilyInstance Then
                Dim oFamilyInstance As FamilyInstance = CType(relatedElement, FamilyInstance)

                vecX = oFamilyInstance.FacingOrientation.Normalize()
                bFound = True
            Else

                ' Curved lines and elements without a curve location leave bFound False, so no
                ' rotation is made.
                If relatedElement.Location IsNot Nothing AndAlso TypeOf relatedElement.Location Is LocationCurve Then
                    Dim oLocationCurve As LocationCurve = CType(relatedElement.Location, LocationCurve)

                    If TypeOf oLocationCurve.Curve Is Line Then
                        Dim oLine As Line = CType(oLocationCurve.Curve, Line)

                        windowLine = familyInstance.HandOrientation.Normalize()
                        vecX = (CurveUtils.GetEndPoint(oLine, 1) - CurveUtils.GetEndPoint(oLine, 0)).Normalize()
                        bFound = True
                    End If
                End If
            End If

            If bFound Then
                ' Angles up to 0.001 radians count as already aligned, both for the given angle
                ' and for the measured one.
                If angle > 0.001 Then
                    Dim oAxis = LineUtils.NewLineBound(p, New XYZ(p.X, p.Y, p.Z - 10))

                    TransformationUtils.RotateElement(familyInstance, oAxis, angle, True)
                Else
                    Dim radians As Double = vecX.AngleOnPlaneTo(windowLine, vecZ)

                    If radians > 0.001 Then
                        Dim axis As Line = LineUtils.NewLineBound(p, New XYZ(p.X, p.Y, p.Z - 10))

                        TransformationUtils.RotateElement(familyInstance, axis, radians, True)

                        ' After the turn about the vertical axis, any remaining angle between hand
                        ' orientation and vecX is corrected about an axis perpendicular to both.
                        ' The instance is then moved back if its location drifted by more than
                        ' 0.001.
                        If calibrateVertical Then
                            windowLine = familyInstance.HandOrientation.Normalize()

                            radians = vecX.AngleTo(windowLine)

                            If radians < 0.001 Or Math.Abs(radians - 2 * Math.PI) < 0.001 Then
                            Else
                                Dim vecY As XYZ = vecX.CrossProduct(windowLine).Normalize()

                                Dim axis0 As Line = LineUtils.NewLineBound(p, p - (vecY * 10))

                                radians = vecX.AngleOnPlaneTo(windowLine, vecY)

                                TransformationUtils.RotateElement(familyInstance, axis0, radians, True)
                            End If

                            Dim newPoint As LocationPoint = CType(familyInstance.Location, LocationPoint)
                            Dim p1 As XYZ = newPoint.Point
                            If oInitialPosition.DistanceTo(p1) > 0.001 Then
                                Try
                                    Dim translation = oInitialPosition - p1
                                    TransformationUtils.MoveElement(familyInstance, translation, True)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            uiApp.ActiveUIDocument.Document.Regenerate()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Casts an unbounded line through point along lineVector (upward Z by default) against the
    ''' related element's geometry. For face-based family instances it also intersects in the
    ''' instance's local coordinates, using the inverse transform of the point, to collect local
    ''' faces. GetSelectedFaceData picks the face and point according to top. Face-hosted symbols
    ''' are placed on that face, and unhosted ones at the point as non-structural. Other hosting
    ''' behaviors, no selection or any exception return Nothing.
    ''' </summary>
    Private Function InsetElementPointFace(ByVal uiApp As UIApplication, ByVal relatedElement As Element, ByVal oFamilySymbol As FamilySymbol, _
                                   ByVal point As XYZ, ByVal top As Boolean, _
                                    Optional ByRef oSelectedFace As Face = Nothing, _
                                    Optional ByVal lineVector As XYZ = Nothing) As FamilyInstance
        Dim oIntersectionTransform As Transform = Nothing
        Try
            If lineVector Is Nothing Then _
                lineVector = New XYZ(0.0, 0.0, 1.0)

            Dim oLine As Line = LineUtils.NewLineUnbound(point, lineVector)

            Dim aFaceRef1 As List(Of Face) = Nothing

            Dim geomlistIntsc As List(Of XYZ) = _
                IntersectionUtils.FindIntersectionsMethodEPP(oLine, relatedElement, aFaceRef1, oIntersectionTransform, Nothing)

            Dim eGeoType As ElementGeometryType = GeometryObjectUtils.GetElementGeometryType(relatedElement)
            Dim geomIntrscFacingOrientation As Line = Nothing, geomlistIntrsctnTrans As List(Of XYZ) = Nothing, aFaceRef As List(Of Face) = Nothing
            If eGeoType = ElementGeometryType.FamilyInstanceFaceBased Then
                Dim vInstanceOrigin As XYZ = TransformUtils.GetInstanceTransformOrigin(relatedElement)
                Dim oTransformVB As Transform = TransformUtils.GetInstanceTransform(relatedElement)
                geomIntrscFacingOrientation = LineUtils.NewLineUnbound(oTransformVB. _
                                                Inverse.OfPoint(point), New XYZ(0.0, 0.0, 1.0))

                geomlistIntrsctnTrans = _
                    IntersectionUtils.GetIntersectionsGeometryInstanceLocal(geomIntrscFacingOrientation, relatedElement, aFaceRef)
            End If

            ' Cleared before selection so the caller sees Nothing when no face is found. If an
            ' exception occurs earlier, the caller's value is left as it was.
            oSelectedFace = Nothing
            Dim ptIntersection As XYZ = Nothing
            GetSelectedFaceData(geomlistIntsc, top, eGeoType, aFaceRef, aFaceRef1, oSelectedFace, ptIntersection)

            If oSelectedFace Is Nothing _
             Or ptIntersection Is Nothing _
             Then _
                Return Nothing

            Dim vPoint As XYZ = New XYZ(0, 0, 0)
            Dim fi As FamilyInstance = Nothing

            Dim hostingBehavior As FamilyHostingBehavior = _
                HostUtils.GetFamilyHostingBehavior(oFamilySymbol)

            Select Case hostingBehavior
                Case FamilyHostingBehavior.Face

                    fi = InsetElementFace(uiApp, ptIntersection, vPoint, oSelectedFace, oFamilySymbol)
                Case FamilyHostingBehavior.None
                    fi = _
                        uiApp.ActiveUIDocument. _
                        Document.Create.NewFamilyInstance(ptIntersection, oFamilySymbol, StructuralType.NonStructural)
                Case Else
            End Select

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try

            Return fi
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Casts a bounded segment from point for 999 units against lineVector. For example, point
    ''' (0,0,10) with lineVector (0,0,1) ends at (0,0,-989). It returns the first intersection and
    ''' the face at the same index, or Nothing for both when there is no hit.
    ''' </summary>
    Private Sub GetInsertionData(ByVal uiApp As UIApplication, ByVal relatedElement As Element, ByVal point As XYZ, ByVal lineVector As XYZ, _
                                 ByRef oSelectedPoint As XYZ, ByRef oSelectedFace As Face)

        Dim pt2 As XYZ = point + lineVector * 999.0 * -1
        Dim line As Line = LineUtils.NewLineBound(point, pt2)
        Dim aFaceRef1 As List(Of Face) = Nothing
        Dim oIntersectionTransform As Transform = Nothing
        Dim geomlistIntsc As List(Of XYZ) = IntersectionUtils.FindIntersectionsMethodEPP(line, relatedElement, aFaceRef1, oIntersectionTransform, Nothing)

        Dim eGeoType As ElementGeometryType = GeometryObjectUtils.GetElementGeometryType(relatedElement)

        Dim geomIntrscFacingOrientation As Line = Nothing
        Dim geomlistIntrsctnTrans As List(Of XYZ) = Nothing

        Dim aFaceRef As List(Of Face) = Nothing

        If eGeoType = ElementGeometryType.FamilyInstanceFaceBased Then

            Dim vInstanceOrigin As XYZ = TransformUtils.GetInstanceTransformOrigin(relatedElement)
            Dim oTransformVB As Transform = TransformUtils.GetInstanceTransform(relatedElement)
            geomIntrscFacingOrientation = LineUtils.NewLineUnbound(oTransformVB. _
                                                                   Inverse.OfPoint(point), New XYZ(0.0, 0.0, 1.0))
            geomlistIntrsctnTrans = _
                IntersectionUtils.GetIntersectionsGeometryInstanceLocal(geomIntrscFacingOrientation, relatedElement, aFaceRef)
        End If

        oSelectedFace = Nothing
        oSelectedPoint = Nothing
        If geomlistIntsc.Count > 0 Then
            oSelectedFace = aFaceRef1(0)
            oSelectedPoint = geomlistIntsc(0)

        End If

    End Sub

    ''' <summary>
    ''' Applies a single rotation about the given axis inside a SubTransaction, which Revit only
    ''' allows while a transaction is open on the document. The commit happens before regeneration,
    ''' so a regeneration failure does not undo the rotation.
    ''' </summary>
    Private Sub Rotate(ByVal uiApp As UIApplication, ByVal oFamilyInstance As FamilyInstance, ByVal p As XYZ, ByVal angle As Double, ByVal axis As Line)
        Dim oTransSub As New Autodesk.Revit.DB.SubTransaction(uiApp.ActiveUIDocument.Document)

        Try
            oTransSub.Start()

            TransformationUtils.RotateElement(oFamilyInstance, axis, angle, True)
            oTransSub.Commit()
            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception
                Dim s As String = ""
            End Try

        Catch ex As Exception
            ' On failure, a sub-transaction still open is rolled back, so partial changes
            ' are discarded.
            If oTransSub.GetStatus() = TransactionStatus.Started Then
                oTransSub.RollBack()
            End If

        End Try

    End Sub

End Class
