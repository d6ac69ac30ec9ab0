' Finds what an inserted family instance should attach to, and works out the points on a curve
' where elements are placed. ProceedConnect2Category casts a line from the instance's location
' point, vertically or sideways, through every document in the container. It then picks the
' nearest hit in the configured categories, attaches the instance to it, and writes its distance
' and deck slope parameters. GetPointsOnLineByRuleParameters chooses between regular spacing along
' the curve and points where other curves cross it. Those crossing curves come from
' GetIntersectionCurves, which in turn uses GetModelLines and GetPoints. All of these read the
' shared _uiApp and _ruleParameterSet fields and return Nothing or a zero vector instead of
' throwing.
Imports Autodesk.Revit.UI
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports ZenneNia.Extentions.MEP.Common
Imports ZenneNia.UnitUtilities

Imports Autodesk.Revit.DB

Imports TelveTor.Utilities
Imports TelveTor.ElementUtils
Imports TelveTor.ElementUtils.StorageClasses
Imports TelveTor.ElementExtentions

Imports TelveTor.Geometry

Imports TelveTor.MepUtils


Partial Public Class ElementInserRules
    Inherits ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules


#Region "Fields"
#End Region

#Region " others methods "
    ''' <summary>
    ''' Returns the vector from the instance's location point to the chosen attachment point, which
    ''' the caller can use for rotation. It returns XYZ.Zero when a required rule parameter is
    ''' missing, when nothing is hit, or when an exception occurs.
    ''' </summary>
    Private Function ProceedConnect2Category(ByRef oFamilyInstance As FamilyInstance, ByVal oRuleParameterSet As RuleParameterSet, ByVal oCurve As Curve) As XYZ

        ' Stays XYZ.Zero unless a hit is found, so any exception caught below also yields a zero
        ' vector.
        Dim result_rotationVector As XYZ = XYZ.Zero
        Try

            'find related element
            CopySlopeFromHost(oFamilyInstance, HostUtils.GetHost(oFamilyInstance), oCurve)

            ' The document is regenerated after the slope copy so that the location and parameter
            ' values read below reflect that change.
            Dim doc As Document = _uiApp.ActiveUIDocument.Document
            DocumentRefreshUtils.RegenerateDocument(_uiApp.ActiveUIDocument.Document)

            ' The container supplies one DocumentInfo per document searched, each with its own
            ' point and vector mapping used inside the loops.
            Dim docCont = New DocumentContainer(_uiApp, True)


            'get parameters value
            Dim ParameterConnectionType As RuleParameter = oRuleParameterSet.GetRuleParameter("ConnectionType")
            ' ConnectionType must exist and be non-empty, because "H" versus anything else decides
            ' the search direction and the attachment kind.
            If ParameterConnectionType Is Nothing Then GoTo ExitPro
            If String.IsNullOrEmpty(ParameterConnectionType.ValueString) Then GoTo ExitPro
            Dim ParameterConnectionDirection As RuleParameter = oRuleParameterSet.GetRuleParameter("ConnectionDirection")
            If ParameterConnectionDirection Is Nothing Then GoTo ExitPro
            Dim ParameterConnect2Category As RuleParameter = oRuleParameterSet.GetRuleParameter("Connect2Category")
            If ParameterConnect2Category Is Nothing Then GoTo ExitPro

            'get line vector
            Dim lineVector As XYZ = VectorUtils.GetVectorOfCurveByXY(oCurve)

            ' The value is converted implicitly to Integer, so a non-numeric string throws and the
            ' outer Catch returns XYZ.Zero. The value -1 means every category listed for this
            ' connection type.
            Dim connect2CategoryStr As String = oRuleParameterSet.GetValueString("Connect2Category")
            'int category
            Dim category As Integer = connect2CategoryStr

            'slope parameter of inserted element
            Dim DistanceToparameter As Parameter = GetDistanceToParameter(oFamilyInstance)
            ' Without the distance parameter there is nowhere to store the result, so the method
            ' exits early with XYZ.Zero.
            If DistanceToparameter Is Nothing Then GoTo ExitPro
            'tranform and rotate
            Dim rotateParameter As Parameter = ParameterUtils.GetParameter(oFamilyInstance, "Connection Rotation")

            Dim deckSlopeParameter As Parameter = _
                ParameterUtils.GetParameter(oFamilyInstance, MEP.Common.HangersManager.DeckSlope_ParameterName)

            Dim listCategoryId As New List(Of BuiltInCategory)
            'get list of category
            If category = -1 Then

                Dim dt As DataTable = _
                    ZenneNia.Extentions.InsertElements.InsertElements.InsertElementsControler.GetConnect2CategoryData( _
                    _uiApp.ActiveUIDocument.Document, ParameterConnectionType.ValueString)

                ' Each row's Id is converted to a BuiltInCategory. A row whose Id is "-1" is
                ' skipped so that -1 never becomes a category.
                For Each dr As DataRow In dt.Rows
                    If Not dr.Item("Id").ToString = "-1" Then
                        Dim categoryId As BuiltInCategory = dr.Item("Id")
                        listCategoryId.Add(categoryId)
                    End If
                Next


            Else


                listCategoryId.Add(category)


            End If

            'Get symbol UniqueId of related element
            Dim RelatedElementId As String = oFamilyInstance.UniqueId


            ' The search starts at the instance's location point. The direction is straight up
            ' (BasisZ) unless the connection type is "H".
            Dim locationPoint As XYZ = LocationUtils.GetLocationPointPoint(oFamilyInstance)
            Dim vector As XYZ = XYZ.BasisZ
            ' For "H", the direction is the cross product of the curve's XY vector and BasisZ,
            ' which gives a horizontal direction perpendicular to the curve.
            If ParameterConnectionType.ValueString = "H" Then
                vector = TelveTor.Geometry.VectorUtils.GetCrossProduct(lineVector, XYZ.BasisZ)
            End If

            ' Default search reach in internal units. It is replaced only when
            ' IntersectionMaxDistance is non-zero (beyond 0.001), after conversion from display
            ' length units. A read failure is swallowed and the default is kept.
            Dim maxDistance As Double = 999000
            Try
                Dim distance As Double = oRuleParameterSet.GetValueDouble("IntersectionMaxDistance", 0)
                If Math.Abs(distance) > 0.001 Then
                    maxDistance = MyUnit.CovertToAPI(distance, _uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
                End If
            Catch ex As Exception

            End Try

            'version 1.0.1
            Dim direction As String = oRuleParameterSet.GetValueString("ConnectionDirection")
            ' "B" and "L" negate the reach, so the bounded segment and outline run opposite to the
            ' search vector. For example, with a reach of 5 and vector BasisZ, the segment goes
            ' from the start point to 5 units below it.
            If (direction = "B") OrElse (direction = "L") Then
                maxDistance = maxDistance * -1
            End If
            'end of version 1.0.1



            Dim intersectionsPoint As New List(Of PointAndElement)
            ' Every category is searched in every document, and all hits are gathered into one
            ' list before the nearest is chosen.
            For Each ConnectCategory As BuiltInCategory In listCategoryId

                'get list of elements of category
                For Each oDI As DocumentInfo In docCont.AllDocumentsInfo
                    Dim free_listOfElements As FilteredElementCollector

                    ' The location point and direction are mapped into this document's
                    ' coordinates, so collection and intersection happen in that document's space.
                    ' Hits are mapped back to the main document below.
                    Dim startPoint As XYZ = oDI.OfPointInInstance(locationPoint)
                    Dim vector_InInstance As XYZ = oDI.OfVectorInInstance(vector)
                    Dim unboundLine As Line = TelveTor.Geometry.LineUtils.NewLineUnbound(startPoint, vector_InInstance)


                    ' The collector is limited to the outline spanned by the start point and the
                    ' far end of the search segment.
                    free_listOfElements = FilteredElementCollectorUtils.GetFilteredElementCollectorByOutlinePointsVertical(oDI.document, startPoint, startPoint + vector_InInstance * maxDistance)

                    Dim boundLine As Line
                    boundLine = LineUtils.NewLineBound(startPoint, startPoint + vector_InInstance * maxDistance)

                    ' "A" searches both ways: the outline and the bounded line run from minus
                    ' reach to plus reach around the start point. For example, with a reach of 5,
                    ' the segment spans 10 units centred on the location point.
                    If direction = "A" Then
                        free_listOfElements = FilteredElementCollectorUtils.GetFilteredElementCollectorByOutlinePointsVertical( _
                            oDI.document, _
                            startPoint + vector_InInstance * maxDistance * -1, _
                            startPoint + vector_InInstance * maxDistance)
                        boundLine = LineUtils.NewLineBound(startPoint + vector_InInstance * maxDistance * -1, startPoint + vector_InInstance * maxDistance)

                    End If

                    ' OfCategory narrows the same collector in place.
                    free_listOfElements.OfCategory(ConnectCategory)

                    ' For the OST_CLines category, the collector is replaced by all ReferencePlane
                    ' elements of the document, without the outline limit.
                    If ConnectCategory = BuiltInCategory.OST_CLines Then
                        free_listOfElements = FilteredElementCollectorUtils.GetFilteredElementCollectorByClass(oDI.document, GetType(ReferencePlane))

                    End If


                    For Each relatedElement As Autodesk.Revit.DB.Element In free_listOfElements
                        'find Related Element by UniqueId

                        'must check same host
                        Dim sameLevelHost As Boolean = False
                        ' An element is skipped when its chain of super components holds more than
                        ' one element and one of them has the inserted instance's UniqueId, so
                        ' parts of the instance itself are not picked as targets.
                        Dim hostElementsList As List(Of Element) = Nothing
                        SubComponentsUtils.GetAllSuperComponents(relatedElement, hostElementsList)
                        If (Not hostElementsList Is Nothing) Then
                            If (hostElementsList.Count > 1) Then
                                For Each e As Element In hostElementsList
                                    If e.UniqueId = RelatedElementId Then
                                        sameLevelHost = True
                                        Exit For
                                    End If
                                Next
                            End If

                        End If

                        If (sameLevelHost) Then Continue For

                        Dim thisLineIntersectionPoint As List(Of TelveTor.ElementUtils.StorageClasses.PointAndElement) = Nothing
                        ' Intersections are tried first with the flag set to True. If that finds
                        ' nothing, the same unbounded line is tried again with False.
                        PointAndElement.FindIntersectionsMethod(unboundLine, relatedElement, thisLineIntersectionPoint, True)

                        If thisLineIntersectionPoint.Count = 0 Then
                            PointAndElement.FindIntersectionsMethod(unboundLine, relatedElement, thisLineIntersectionPoint, False)
                        End If


                        ' A reference plane is intersected directly with the bounded segment. Its
                        ' Plane is stored as additional data so the deck slope step can read its
                        ' normal.
                        If TypeOf relatedElement Is ReferencePlane Then


                            Dim rPlane As Autodesk.Revit.DB.ReferencePlane = CType(relatedElement, Autodesk.Revit.DB.ReferencePlane)

                            Dim itPoint As XYZ = IntersectionUtils.LinePlaneIntersection(rPlane.Plane, boundLine)
                            'Find intersection point between line and category
                            If Not itPoint Is Nothing Then
                                If thisLineIntersectionPoint Is Nothing Then thisLineIntersectionPoint = New List(Of PointAndElement)
                                thisLineIntersectionPoint.Add(New PointAndElement(itPoint, rPlane, rPlane.Plane))

                            End If
                        End If

                        If Not thisLineIntersectionPoint Is Nothing Then

                            For Each pae As PointAndElement In thisLineIntersectionPoint

                                ' A hit is kept only when its perpendicular projection onto the
                                ' bounded segment returns a point. Kept hits are stored in
                                ' main-document coordinates together with their element and face
                                ' or plane data.
                                Dim projPoint As XYZ = ProjectionUtils.GetPointProjectedPerpendicular(boundLine, pae.Point)

                                If Not projPoint Is Nothing Then
                                    Dim pointInMaindDoc As XYZ = oDI.OfPointInMainDocument(pae.Point)
                                    intersectionsPoint.Add(New PointAndElement(pointInMaindDoc, pae.Element, pae.AdditionalData))
                                End If
                            Next
                        End If


                    Next
                Next

            Next

            ' Only the hit nearest to the location point is used. Attachment, parameter copying,
            ' cutting and sizing all refer to that one element.
            If intersectionsPoint.Count > 0 Then
                'find nearest point of current line
                Dim nearestPointAndElement As PointAndElement = PointAndElement.GetNearestPoint(locationPoint, intersectionsPoint)


                HangersManager.AddNewAttachment(oFamilyInstance, _
                                                             nearestPointAndElement, _
                                                             ParameterConnectionType.ValueString)


                'Add as a dependent
                'Add Elevation parameter
                CopyParametersFromConnectsToInsertedElement(nearestPointAndElement.Element, oFamilyInstance, _
                                                            BuiltInParameterGroup.PG_CONSTRAINTS)


                'cut connect with inserted element
                CutConnected(nearestPointAndElement.Element, oFamilyInstance)

                'extend length
                Dim projPointLine As XYZ = TelveTor.Geometry.ProjectionUtils.GetPointProjected(oCurve, nearestPointAndElement.Point)
                ' The stored distance is measured from the hit point to its projection on the
                ' curve. For example, with the curve at Z=3 and a hit directly above at Z=5, the
                ' value set is 2.
                Dim distanceLenght As Double = projPointLine.DistanceTo(nearestPointAndElement.Point)
                DistanceToparameter.Set(distanceLenght)


                ' The result vector points from the location point to the hit, so its length is
                ' the distance along the search direction.
                result_rotationVector = VectorUtils.GetVector(locationPoint, nearestPointAndElement.Point)

                ' A failure in horizontal hanger processing is swallowed, so the deck slope step
                ' and the regeneration still run.
                Try
                    If ParameterConnectionType.ValueString = "H" Then
                        Dim oHangersManager As _
                            New ZenneNia.Extentions.MEP.Common.HangersManager(_uiApp, "InsertElements")
                        oHangersManager.ProceedHorizontal(oFamilyInstance, nearestPointAndElement.Element)


                    End If
                Catch ex As Exception

                End Try

                'version 1.0.1
                Try

                    ' Deck slope applies only to non-horizontal connections and only when the
                    ' instance has that parameter. Any other kind of hit data sets it to 0.
                    If (Not deckSlopeParameter Is Nothing) And Not (ParameterConnectionType.ValueString = "H") Then

                        If TypeOf nearestPointAndElement.AdditionalData Is PlanarFace Then
                            Dim relatedPlanarFace As PlanarFace = nearestPointAndElement.AdditionalData
                            Dim relatedFaceNormal As XYZ = nearestPointAndElement.AdditionalDataNormal

                            ' The slope is the angle from BasisZ to the face normal, measured on
                            ' the plane whose normal is the reversed hand orientation. A normal
                            ' collinear with Z within 0.001 gives 0.
                            If Not VectorUtils.IsCollinearVectors(XYZ.BasisZ, relatedFaceNormal, 0.001) Then


                                Dim rotationAngle2 As Double = XYZ.BasisZ.AngleOnPlaneTo(relatedFaceNormal, _
                                                                                         oFamilyInstance.HandOrientation * -1)

                                ' Angles within a quarter turn of a full turn become negative. For
                                ' example, 6.109 rad (about 350°) gives 2π−6.109 = 0.174 < π/2, so
                                ' the value becomes −0.174. An angle of 0.524 stays unchanged.
                                If Math.Abs(2 * Math.PI - rotationAngle2) < Math.PI / 2 Then rotationAngle2 = rotationAngle2 - (2 * Math.PI)

                                deckSlopeParameter.Set(rotationAngle2)

                            Else

                                deckSlopeParameter.Set(0)

                            End If

                        ElseIf TypeOf nearestPointAndElement.AdditionalData Is Plane Then

                            Dim relatedPlane As Plane = nearestPointAndElement.AdditionalData
                            Dim relatedPlaneNormal As XYZ = nearestPointAndElement.AdditionalDataNormal
                            ' A plane normal whose Z is below 0.001 is flipped, so the angle is
                            ' measured to an upward-facing normal rather than its opposite.
                            If relatedPlaneNormal.Z < 0.001 Then relatedPlaneNormal = relatedPlaneNormal * -1

                            If Not VectorUtils.IsCollinearVectors(XYZ.BasisZ, relatedPlaneNormal, 0.001) Then
                                Dim rotationAngle2 As Double = XYZ.BasisZ.AngleOnPlaneTo(relatedPlaneNormal, _
                                                                                         oFamilyInstance.HandOrientation * -1)

                                ' The same full-turn wrap as for faces applies, so small downward
                                ' tilts are stored as negative angles.
                                If Math.Abs(2 * Math.PI - rotationAngle2) < Math.PI / 2 Then rotationAngle2 = rotationAngle2 - (2 * Math.PI)
                                deckSlopeParameter.Set(rotationAngle2)
                            Else

                                deckSlopeParameter.Set(0)

                            End If


                        Else
                            deckSlopeParameter.Set(0)
                        End If

                    End If
                Catch ex As Exception

                End Try
                'end of version 1.0.1

            End If


            ' The final regeneration makes the parameter, attachment and cut changes visible to
            ' later reads.
            DocumentRefreshUtils.RegenerateDocument(_uiApp.ActiveUIDocument.Document)

        Catch ex As Exception
        End Try

        Return result_rotationVector


' Reached only by GoTo when a required parameter is missing. It skips the regeneration and returns
' a zero vector.
ExitPro:
        Return XYZ.Zero


    End Function

    ''' <summary>
    ''' Method gets model lines of specifig graphics style 
    ''' </summary>
    Private Function GetModelLines(ByVal lineGraphicsStyle As GraphicsStyle) As List(Of ModelLine)
        ' Returns Nothing, never an empty list, when no line matches or when an exception occurs,
        ' so callers must check for Nothing.
        Try

            ' Styles are compared by the integer value of their element id. A line with no line
            ' style is ignored.
            Dim styleId As Integer = lineGraphicsStyle.Id.IntegerValue

            Dim result As New List(Of ModelLine)
            Dim ocOL As FilteredElementCollector = _
                    FilteredElementCollectorUtils.GetFilteredElementCollectorByClass( _
                    _uiApp.ActiveUIDocument.Document, GetType(CurveElement))

            ' Every CurveElement in the active document is scanned, and only ModelLine instances
            ' are kept.
            For Each el As Element In ocOL
                If TypeOf el Is ModelLine Then
                    Dim mLine As ModelLine = el
                    If Not mLine.LineStyle Is Nothing Then
                        If mLine.LineStyle.Id.IntegerValue = styleId Then
                            result.Add(mLine)
                        End If

                    End If
                End If
            Next

            If result.Count > 0 Then Return result

        Catch ex As Exception
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Method gets intesection points of curves and curves list
    ''' </summary>
    Private Function GetPoints(ByVal oCurve As Curve, ByVal lines As List(Of Curve)) As List(Of XYZ)
        ' Only a straight oCurve is handled. Any other curve type, no crossings, or an exception
        ' returns Nothing.
        Try

            If Not TypeOf oCurve Is Line Then Return Nothing

            'create lower line with same x and y as oCurve
            Dim result As New List(Of XYZ)
            ' Both curves are flattened onto the lower Z of oCurve's end points, so the crossing
            ' is found in plan. It is then lifted back onto the sloped oCurve with a vertical line
            ' through the plan point.
            Dim startLine As XYZ = CurveUtils.GetEndPoint(oCurve, 0)
            Dim endLine As XYZ = CurveUtils.GetEndPoint(oCurve, 1)
            Dim lineVector As XYZ = VectorUtils.GetVectorOfCurve(oCurve)
            Dim zmm As Double = startLine.Z
            If endLine.Z < zmm Then zmm = endLine.Z
            Dim newStart As New XYZ(startLine.X, startLine.Y, zmm)
            Dim newEnd As New XYZ(endLine.X, endLine.Y, zmm)

            Dim sLine As Line = LineUtils.NewLineBound(newStart, newEnd)

            For Each itCurve As Curve In lines

                If itCurve Is Nothing Then Continue For
                ' Only straight lines in the list are tested. Null entries and other curve types
                ' are skipped.
                If TypeOf itCurve Is Line Then

                    Dim lineStartPoint As XYZ = CurveUtils.GetEndPoint(itCurve, 0)
                    Dim lineEndPoint As XYZ = CurveUtils.GetEndPoint(itCurve, 1)
                    Dim oneCurveStartPointLower As New XYZ(lineStartPoint.X, lineStartPoint.Y, zmm)
                    Dim oneCurveEndPointLower As New XYZ(lineEndPoint.X, lineEndPoint.Y, zmm)
                    Dim lineL As Line = LineUtils.NewLineBound(oneCurveStartPointLower, oneCurveEndPointLower)
                    Dim intersectPoint As XYZ = IntersectionUtils.GetCurvesIntersectionPoint(sLine, lineL)
                    If Not intersectPoint Is Nothing Then
                        Dim vert As Line = TelveTor.Geometry.LineUtils.NewLineUnbound(intersectPoint, XYZ.BasisZ)
                        ' Worked example: oCurve (0,0,10)-(10,0,12) and a crossing line
                        ' (5,-5,0)-(5,5,0) both flatten to Z=10 and meet at (5,0,10). The vertical
                        ' line through that point meets oCurve at (5,0,11), which is the point
                        ' returned.
                        Dim originalIntersectionPoint As XYZ = IntersectionUtils.GetCurvesIntersectionPoint(oCurve, vert)
                        If Not originalIntersectionPoint Is Nothing Then

                            ' Duplicates are dropped. A point whose distance to an existing point
                            ' rounds to 0 at four decimals is not added again.
                            Dim t = From p In result _
                                    Let d = p.DistanceTo(originalIntersectionPoint) _
                                    Where Math.Round(d, 4) = 0 _
                                    Select p

                            If t.Count = 0 Then
                                result.Add(originalIntersectionPoint)
                            End If


                        End If
                    End If

                End If
            Next
            If result.Count > 0 Then Return result
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Without an IntersectionCategory, or with "-1", points come from regular spacing along the
    ''' curve. Otherwise they come from where matching curves cross oCurve.
    ''' </summary>
    Private Function GetPointsOnLineByRuleParameters(ByVal relatedElement As Autodesk.Revit.DB.Element, _
                                                     ByVal oCurve As Curve, _
                                                     ByVal startExtention As Double, _
                                                     ByVal endExtention As Double, _
                                                     ByVal fixNumber As Boolean, _
                                                     ByVal number As Integer, _
                                                     ByVal distance As Double, _
                                                     ByVal _justification As Global.ZenneNia.Extentions.InsertElements.InsertElements.Justification, _
                                                     Optional ByRef rest As Double = 0, _
                                                     Optional ByRef segmentLength As Double = 0) As List(Of XYZ)

        Try
            Dim result As List(Of XYZ) = Nothing

            Dim parameterIntersectionCategory As RuleParameter = _ruleParameterSet.GetRuleParameter("IntersectionCategory")
            If parameterIntersectionCategory Is Nothing OrElse parameterIntersectionCategory.ValueString = "-1" Then
                result = Me.GetPointsOnLine_new(oCurve, _
                                  startExtention, _
                                  endExtention, _
                                  fixNumber, _
                                  number, _
                                  distance, _
                                  _justification)
                Return result
            End If

            Dim intersectionCurves As List(Of Curve) = GetIntersectionCurves(relatedElement)
            ' When no intersection curves are found, a resolvable IntersectionFamilyType element
            ' ends the method with Nothing. Otherwise regular spacing is used as a fallback.
            If intersectionCurves Is Nothing Then
                Try


                    'version 1.0.1
                    'find location line(start and end)
                    'get family of location line
                    Dim parameterLocationLineFamilyType = _ruleParameterSet.GetRuleParameter("IntersectionFamilyType")
                    If Not parameterLocationLineFamilyType Is Nothing Then
                        Dim IntersectionFamilyTypeName As String = parameterLocationLineFamilyType.ValueString
                        ' The rule value is converted straight to an element id integer. A
                        ' non-numeric value throws inside this Try and falls through to regular
                        ' spacing.
                        Dim LocationLineFamilyTypeId As Integer = CType(IntersectionFamilyTypeName, Integer)
                        Dim oLocationLineFamilyType As Element = _
                            CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, LocationLineFamilyTypeId)

                        If Not oLocationLineFamilyType Is Nothing Then
                            Return Nothing
                        End If
                    End If


                Catch ex As Exception

                End Try
                result = Me.GetPointsOnLine_new(oCurve, _
                                    startExtention, _
                                    endExtention, _
                                    fixNumber, _
                                    number, _
                                    distance, _
                                    _justification)
            Else
                ' The crossing points with the gathered curves replace regular spacing, so the
                ' number of points follows the number of crossings.
                result = GetPoints(oCurve, intersectionCurves)

            End If

            Return result

        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Method gets a list of Revit curves used in the intersection of the line
    ''' </summary>
    Private Function GetIntersectionCurves(ByVal relatedElement As Autodesk.Revit.DB.Element) As List(Of Curve)
        ' IntersectionFamilyType holds an element id. A GraphicsStyle id selects model lines drawn
        ' in that style. Any other element selects placed elements of the same category and type
        ' near the related element.
        Try


            Dim result As New List(Of Curve)

            Dim ruleParameterSet As RuleParameterSet = _ruleParameterSet

            Dim IntersectionFamilyTypeName As String = ruleParameterSet.GetValueString("IntersectionFamilyType")
            ' A non-numeric value throws here and the outer Catch returns Nothing.
            Dim LocationLineFamilyTypeId As Integer = CType(IntersectionFamilyTypeName, Integer)

            'family type of location line
            Dim oLocationLineFamily As Element = _
                CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, LocationLineFamilyTypeId)

            ' An id that resolves to no element in the active document means there are no curves
            ' to use.
            If oLocationLineFamily Is Nothing Then
                Return Nothing
            End If

            If TypeOf oLocationLineFamily Is GraphicsStyle Then
                'location element is model line


                Dim modelLinesList As List(Of ModelLine) = Nothing
                If Not String.IsNullOrEmpty(LocationLineFamilyTypeId) Then
                    Try
                        Dim oGraphicsStyle As GraphicsStyle = Nothing
                        Dim lineStyleId As Integer = -1

                        lineStyleId = LocationLineFamilyTypeId

                        If lineStyleId <> -1 Then
                            oGraphicsStyle = CType(CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, lineStyleId), GraphicsStyle)

                            If Not oGraphicsStyle Is Nothing Then
                                modelLinesList = GetModelLines(oGraphicsStyle)

                                ' Every model line of the style in the whole document contributes
                                ' its location curve, regardless of distance from the related
                                ' element.
                                For Each oModelLineItem As ModelLine In modelLinesList

                                    Dim intersectionCurve As Curve = LocationUtils.GetLocationCurveCurve(oModelLineItem)
                                    If Not intersectionCurve Is Nothing Then
                                        result.Add(intersectionCurve)
                                    End If


                                Next

                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If


            Else

                ' The related element's bounding box is stretched only vertically, by the
                ' converted IntersectionMaxDistance. For example, a box with Z from 2 to 4 and a
                ' reach of 1 is searched from Z=1 to Z=5. A distance of 0 adds no margin.
                Dim relatedElementBox As BoundingBoxXYZ = relatedElement.BoundingBox(Nothing)
                If Not relatedElementBox Is Nothing Then


                    'get max and mn point

                    'version 1.0.1
                    Dim distance As Double = ruleParameterSet.GetValueDouble("IntersectionMaxDistance", 0)
                    Dim maxDistance As Double = MyUnit.CovertToAPI(distance, _
                                                                   _uiApp.ActiveUIDocument.Document, UnitType.UT_Length)

                    'end of version 1.0.1

                    Dim free_listOfElements As FilteredElementCollector = _
                        FilteredElementCollectorUtils.GetFilteredElementCollectorByBoundingBoxXYZ( _
                        _uiApp.ActiveUIDocument.Document, _
                        New XYZ(relatedElementBox.Min.X, relatedElementBox.Min.Y, relatedElementBox.Min.Z - (maxDistance)), _
                        New XYZ(relatedElementBox.Max.X, relatedElementBox.Max.Y, relatedElementBox.Max.Z + (maxDistance)), _
                        True)

                    ' Candidates are narrowed to the category of the IntersectionFamilyType
                    ' element and then matched on their type id.
                    free_listOfElements.OfCategoryId(oLocationLineFamily.Category.Id)


                    For Each itemElement As Autodesk.Revit.DB.Element In free_listOfElements
                        Try

                            ' A failure on one candidate, such as an element without a type, is
                            ' caught per item, so the remaining candidates are still checked.
                            Dim itemElementTypeFamilyTypeId As Integer = _
                                ElementInfoUtils.GetObjectTypeAsElement(itemElement, Nothing).Id.IntegerValue


                            If itemElementTypeFamilyTypeId = LocationLineFamilyTypeId Then

                                Dim intersectionCurve As Curve = LocationUtils.GetLocationCurveCurve(itemElement)
                                If Not intersectionCurve Is Nothing Then
                                    result.Add(intersectionCurve)
                                End If
                            End If
                        Catch ex As Exception

                        End Try


                    Next
                End If
            End If

            ' An empty result is returned as Nothing, which makes the caller fall back to regular
            ' spacing or exit.
            If result.Count > 0 Then
                Return result
            Else
                Return Nothing
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function


#End Region

End Class
