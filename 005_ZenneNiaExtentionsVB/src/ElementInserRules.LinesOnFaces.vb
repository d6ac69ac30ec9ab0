' Places instances of a family symbol along the straight location curves of the elements held in
' the rows of _relatedElements1. There are three variants: on faces along any straight line, on
' faces along vertical lines only, and hosted or ceiling-placed along non-vertical lines. Each
' variant reads the same layout settings from a rule parameter set and converts lengths into API
' units once. It then asks a point helper for the insertion points of each element. For each point
' it creates the instance, regenerates the document, adjusts the instance and records the
' host/instance pair in the supplied InsertedElementData; the face variants also register each
' instance with HangersManager. Each row runs inside its own Try, so a failure drops the remaining
' points of that element only, and the loop goes on with the next row.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.UI
Imports TelveTor
Imports TelveTor.Geometry
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementUtils
Imports TelveTor.ElementUtils.GeometryUtils
Imports ZenneNia.UnitUtilities
Imports ZenneNia.Extentions
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration

Partial Public Class ElementInserRules
    Inherits ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

#Region "Line+Face /03"

    ''' <summary>
    ''' Face placement along any straight host line; the vertical test further down has an empty
    ''' body, so vertical and non-vertical lines both go on.
    ''' </summary>
    Public Sub InsetElementsLineFace_new(ByVal uiApp As UIApplication, ByVal oRuleParameterSet As ZenneNia.Extentions.Common.Serializations.RuleParameters.RuleParameterSet, ByVal oFamilySymbol As FamilySymbol, ByVal oElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData, ByVal top As Boolean, ByVal rewriteParameters As Boolean, ByVal rci As ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.RulesConfigurationItem)

        Dim cc As New ParameterChanger(_relatedElements1)

        'Rule parameteers
        Dim SEExtension As Double = oRuleParameterSet.GetValueDouble("SEExtension", 0.0)
        Dim LayoutRuleString As String = oRuleParameterSet.GetValueString("LayoutRule")
        Dim LayoutRuleValue As String = oRuleParameterSet.GetValueString("LayoutRuleValue")
        Dim Justification As String = oRuleParameterSet.GetValueString("Justification")
        Dim Offset As Double = oRuleParameterSet.GetValueDouble("Offset", 0.0)

        Dim Offset_api As Double = MyUnit.CovertToAPI(Offset, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)

        ' These enum conversions, like the unit conversions around them, run before the row loop's
        ' Try, so a bad rule value ends the whole call instead of skipping one element.
        Dim LayoutRuleEnm As LayoutRule = CType(LayoutRuleString, LayoutRule)
        Dim justificationEnm As Justification = CType(Justification, Justification)


        Dim linearSpacing As Double = 0.0
        Dim count As Integer = 0
        Dim IsCount As Boolean = False

        ' Only FixedDistance and FixedNumber are handled here; any other layout rule leaves
        ' spacing 0, count 0 and IsCount False, and the point helper receives those values as they
        ' are.
        Select Case LayoutRuleEnm
            Case LayoutRule.FixedDistance
                linearSpacing = CType(LayoutRuleValue, Double)
            Case LayoutRule.FixedNumber
                count = CType(LayoutRuleValue, Integer)
                IsCount = True
        End Select

        Dim SEExtension_api As Double = SEExtension
        ' The converted extension is passed as both the start and the end extension, so the same
        ' length applies at both ends of the line.
        Dim SEExtension_int As Double = MyUnit.CovertToAPI(SEExtension, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        Dim linearSpacingAPI As Double = MyUnit.CovertToAPI(linearSpacing, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)

        For Each oDataRow As DataRow In _relatedElements1.Rows

            Try

                Dim oElement As Element = CType(oDataRow("ElementObject"), Element)

                ' Elements whose document is not the active UI document are skipped, so instances
                ' are only created in the active document.
                If ElementUtils.DocumentUtils.IsActiveUIDocument(uiApp, oElement.Document) = False Then Continue For

                If oElement.Location Is Nothing = True Then
                    Continue For
                End If
                Dim el As Curve

                ' The recalculated location curve is used; only Line results go on, and arcs and
                ' other curve types are skipped.
                el = LocationExtensionUtils.GetLocationCurveCurveRecalculated(oElement)

                If el Is Nothing = True Then Continue For

                If TypeOf el Is Line = False Then Continue For


                If Geometry.LineUtils.IsLineVertical(CType(el, Line)) = TriState.False Then

                End If

                ' vectorCurve is the line direction taken in XY. Crossing it with the Z axis gives
                ' the horizontal perpendicular: for direction (1,0,0), (1,0,0) × (0,0,1) =
                ' (0,-1,0).
                Dim vectorCurve As XYZ = Geometry.VectorUtils.GetVectorOfCurveByXY(el)
                Dim vectorCurve2 As XYZ = vectorCurve.CrossProduct(New XYZ(0, 0, 1)).Normalize

                Dim listOfInsertionPoints As List(Of XYZ) = GetPointsOnLineByRuleParameters(oElement, el, SEExtension_int, SEExtension_int, IsCount, count, linearSpacingAPI, justificationEnm)

                If listOfInsertionPoints Is Nothing = True Then Continue For

                Dim oFamilyInstance As FamilyInstance = Nothing
                ' Connector width/height vectors are read once per element and corrected for each
                ' point's line vector inside the loop.
                Dim connectorsWH As MepCurveWHVectors = GetWHFromConnectors(oElement)
                ' One GUID per host element, shared by every instance placed on that element when
                ' AddRule records it.
                Dim ourId As Guid = Guid.NewGuid

                Dim _ourId As String = ourId.ToString
                For Each pointOfInsertion As XYZ In listOfInsertionPoints

                    Dim VectorLine As XYZ = GetLineVector(el, pointOfInsertion)

                    If connectorsWH Is Nothing = False Then connectorsWH.CorrectHeightAndOffsetVectors(VectorLine, vectorCurve2)

                    ' The point is shifted by the offset along the perpendicular, with the top
                    ' flag, before InsetElementPointFace uses it to look for a face.
                    pointOfInsertion = CorrectPoint(pointOfInsertion, oElement, vectorCurve2, Offset_api, VectorLine, top)

                    Dim oFace As Face = Nothing

                    oFamilyInstance = InsetElementPointFace(uiApp, oElement, oFamilySymbol, pointOfInsertion, top, oFace, vectorCurve2)

                    ' Regeneration makes the new instance current before it is rotated, connected
                    ' and flipped; a failure here is ignored so those steps still run.
                    Try
                        uiApp.ActiveUIDocument.Document.Regenerate()
                    Catch ex As Exception

                    End Try

                    RotateFamilyInstance(oElement, oFamilyInstance, True)

                    ' The rule set is written into rci before each AddRule, so the recorded rule
                    ' carries the parameters used for this placement.
                    rci.RuleParameters = oRuleParameterSet
                    ZenneNia.Extentions.MEP.Common.HangersManager.AddRule(oFamilyInstance, oElement, rci, _ourId)

                    Dim OldLine As XYZ = ProceedConnect2Category(oFamilyInstance, oRuleParameterSet, el)

                    FlipFamilyInstanceWorkPlane(oElement, oFamilyInstance)

                    oElementSet.AddItem(oElement, oFamilyInstance)

                Next

            Catch ex As Exception

            End Try

        Next

    End Sub

#End Region

#Region "Vertical Line+Face /10 "

    ''' <summary>
    ''' Face placement restricted to vertical straight lines, with insertion points measured from
    ''' the lower end.
    ''' </summary>
    Public Sub InsetElementsVerticalLineFace_new(ByVal uiApp As UIApplication, ByVal oRuleParameterSet As ZenneNia.Extentions.Common.Serializations.RuleParameters.RuleParameterSet, ByVal oFamilySymbol As FamilySymbol, ByVal oElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData, ByVal top As Boolean, ByVal rewriteParameters As Boolean, ByVal rci As ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration.RulesConfigurationItem)

        ' These ids are compared with the host's Category.Id.IntegerValue further down.
        Dim sleeve_pipe As Integer = -2008000
        Dim sleeve_cable_tray As Integer = -2008044
        Dim wall As Integer = -2008130
        Dim floor As Integer = -2008132
        Dim generic As Integer = -2000151


        ' cc is handed to ProceedFaceFamilyInstance for each instance that was placed on a face.
        Dim cc As New ParameterChanger(_relatedElements1)
        Dim SEExtension As Double = oRuleParameterSet.GetValueDouble("SEExtension", 0)
        Dim LayoutRuleString As String = oRuleParameterSet.GetValueString("LayoutRule")
        Dim LayoutRuleValue As String = oRuleParameterSet.GetValueString("LayoutRuleValue")
        Dim Justification As String = oRuleParameterSet.GetValueString("Justification")
        Dim Rotation As Double = oRuleParameterSet.GetValueDouble("Rotation", 0.0)

        Dim LayoutRuleEnm As LayoutRule = CType(LayoutRuleString, LayoutRule)
        Dim justificationEnm As Justification = CType(Justification, Justification)

        Dim linearSpacing As Double = 0.0
        Dim count As Integer = 0
        Dim IsArray As Boolean = False

        Select Case LayoutRuleEnm
            Case LayoutRule.FixedDistance
                linearSpacing = CType(LayoutRuleValue, Double)
            Case LayoutRule.FixedNumber
                count = CType(LayoutRuleValue, Integer)
                IsArray = True
        End Select

        Dim SEExtension_api As Double = MyUnit.CovertToAPI(SEExtension, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)

        Dim SEExtension_int As Double = SEExtension
        ' Elevation_api is the converted SEExtension as well, so both extension arguments of
        ' GetPointsOnLine_new get the same value.
        Dim Elevation_api As Double = MyUnit.CovertToAPI(SEExtension_int, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        Dim linearSpacingAPI As Double = MyUnit.CovertToAPI(linearSpacing, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        ' The angle is negated after conversion, so a stored rotation that converts to +θ turns
        ' the default direction by -θ around Z.
        Dim Rotation_api As Double = MyUnit.CovertToAPI(Rotation, uiApp.ActiveUIDocument.Document, UnitType.UT_Angle)
        Rotation_api *= -1

        For Each oDataRow As DataRow In _relatedElements1.Rows

            Try

                Dim oElement As Element = CType(oDataRow("ElementObject"), Element)

                If ElementUtils.DocumentUtils.IsActiveUIDocument(uiApp, oElement.Document) = False Then Continue For

                If oElement.Location Is Nothing = True Then
                    Continue For
                End If
                Dim el As Curve

                Dim locationObject As Location = oElement.Location

                ' Unlike the first variant, the raw LocationCurve is used here, not a recalculated
                ' curve.
                If TypeOf locationObject Is LocationCurve = False Then Continue For

                Dim locationCurve As LocationCurve = CType(locationObject, LocationCurve)
                el = locationCurve.Curve

                If TypeOf el Is Line = False Then Continue For


                ' Only lines the helper reports as TriState.True go on; False and undetermined
                ' results are skipped.
                If Geometry.LineUtils.IsLineVertical(CType(el, Line)) <> TriState.True Then
                    Continue For
                End If

                If TypeOf el Is Line = False Then Continue For

                ' MEP curves whose width and height come from connectors are left out of this
                ' variant.
                If TypeOf oElement Is MEPCurve AndAlso ElementInserRules.IfToGetWHFromConnectors(CType(oElement, MEPCurve)) = True Then
                    Continue For
                End If

                Dim line As Line = CType(el, Line)


                Dim elPoint1 As XYZ = Geometry.CurveUtils.GetEndPoint(line, 0)
                Dim elPoint2 As XYZ = Geometry.CurveUtils.GetEndPoint(line, 1)

                ' The line is reoriented so it starts at the lower end: endpoints at Z 10 and Z 0
                ' give a line from Z 0 to Z 10.
                If elPoint1.Z > elPoint2.Z Then line = LineUtils.NewLineBound(elPoint2, elPoint1)

                ' SEExtensionOption.None is passed explicitly for the extension handling.
                Dim listOfInsertionPoints As List(Of XYZ) = GetPointsOnLine_new(line, SEExtension_api, Elevation_api, IsArray, count, linearSpacingAPI, justificationEnm, optSE:=SEExtensionOption.None)
                If listOfInsertionPoints Is Nothing = True Then Continue For

                Dim ourId As Guid = Guid.NewGuid
                Dim _ourId As String = ourId.ToString
                For Each pointOfInsertion As XYZ In listOfInsertionPoints

                    Dim oFace As Face = Nothing

                    ' Both the corrected point and the face start as Nothing and come back through
                    ' GetInsertionData's last two arguments.
                    Dim pointOfInsertionCorrected As XYZ = Nothing

                    Dim vectorDefault As XYZ = New XYZ(0, 1, 0).Normalize
                    ' The default Y axis is rotated by the negated rotation and passed to
                    ' GetInsertionData as the insertion vector.
                    Dim vectorIns As XYZ = VectorUtils.RotateVectorAroundZ(vectorDefault, Rotation_api)


                    'to get x and y of point of insertion
                    GetInsertionData(uiApp, oElement, pointOfInsertion, vectorIns, pointOfInsertionCorrected, oFace)


                    Dim origin As XYZ = New XYZ(0, 0, 0)
                    ' The instance is placed on the face and corrected point that GetInsertionData
                    ' returned, with a zero vector as the second point argument.
                    Dim oFamilyInstance As FamilyInstance = InsetElementFace(uiApp, pointOfInsertionCorrected, origin, oFace, oFamilySymbol)

                    Try
                        uiApp.ActiveUIDocument.Document.Regenerate()
                    Catch ex As Exception

                    End Try

                    Try
                        uiApp.ActiveUIDocument.Document.Regenerate()
                    Catch ex As Exception

                    End Try

                    ' When no face was found, ProceedFaceFamilyInstance is skipped, but the
                    ' instance is still registered with HangersManager below.
                    If oFace Is Nothing = False Then

                        ' Hosts in the listed categories keep their own parameters (rewriteParameters
                        ' False). All other hosts pass rewriteParameters on.
                        If oElement.Category.Id.IntegerValue = sleeve_pipe OrElse oElement.Category.Id.IntegerValue = sleeve_cable_tray OrElse oElement.Category.Id.IntegerValue = wall OrElse oElement.Category.Id.IntegerValue = floor OrElse oElement.Category.Id.IntegerValue = generic Then
                            ProceedFaceFamilyInstance(uiApp, oElement, oFamilyInstance, cc, oElementSet, True, False)
                        Else
                            ProceedFaceFamilyInstance(uiApp, oElement, oFamilyInstance, cc, oElementSet, True, rewriteParameters)
                        End If
                    End If


                    Dim DistToEdge As String = ""

                    ' As in the first variant, the shared per-element GUID ties all instances of
                    ' this host together in AddRule.
                    rci.RuleParameters = oRuleParameterSet
                    ZenneNia.Extentions.MEP.Common.HangersManager.AddRule(oFamilyInstance, oElement, rci, _ourId)

                Next

            Catch ex As Exception

            End Try

        Next

    End Sub

#End Region

#Region "Line /02 "

#End Region

#Region "VerticalLine /03"

    ''' <summary>
    ''' Point placement along non-vertical straight lines: each point is shifted sideways by the
    ''' offset and then placed through ceiling hosting or through a hosted family instance.
    ''' </summary>
    Private Sub InsetElementsLine_new(ByVal uiApp As UIApplication, ByVal oRuleParameterSet As ZenneNia.Extentions.Common.Serializations.RuleParameters.RuleParameterSet, ByVal oFamilySymbol As FamilySymbol, ByVal oElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData)

        Dim oDoc As Document = uiApp.ActiveUIDocument.Document

        Dim cc As New ParameterChanger(_relatedElements1)

        'Rule parameteers
        Dim Offset As Double = oRuleParameterSet.GetValueDouble("Offset", 0.0)
        Dim Elevation As Double = oRuleParameterSet.GetValueDouble("Elevation", 0.0)
        Dim LayoutDirection As Double = oRuleParameterSet.GetValueDouble("LayoutDirection", 0.0)
        Dim SEExtension As Double = oRuleParameterSet.GetValueDouble("SEExtension", 0.0)

        Dim LayoutRuleString As String = oRuleParameterSet.GetValueString("LayoutRule")
        Dim LayoutRuleValue As String = oRuleParameterSet.GetValueString("LayoutRuleValue")
        Dim Justification As String = oRuleParameterSet.GetValueString("Justification")

        ' Unlike the face variants, this variant also reads a layout direction, stored as a number
        ' and cast to the enum.
        Dim LayoutRuleEnm As LayoutRule = CType(LayoutRuleString, LayoutRule)
        Dim justificationEnm As Justification = CType(Justification, Justification)
        Dim direction As LayoutDirection = CType(LayoutDirection, LayoutDirection)

        Dim linearSpacingLine As Double = 0.0
        Dim count As Integer = 0
        Dim IsArray As Boolean = False

        Select Case LayoutRuleEnm
            Case LayoutRule.FixedDistance
                linearSpacingLine = CType(LayoutRuleValue, Double)
            Case LayoutRule.FixedNumber
                count = CType(LayoutRuleValue, Integer)
                IsArray = True
        End Select

        Dim SEExtension_api As Double = MyUnit.CovertToAPI(SEExtension, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)

        Dim SEExtension_int As Double = SEExtension
        Dim SEExtensionInt_api As Double = MyUnit.CovertToAPI(SEExtension_int, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        Dim linearSpacing_int As Double = linearSpacingLine
        Dim linearSpacing_api As Double = MyUnit.CovertToAPI(linearSpacing_int, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        Dim Elevation_int As Double = Elevation
        Dim Elevation_api As Double = MyUnit.CovertToAPI(Elevation_int, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
        Dim Offset_api As Double = MyUnit.CovertToAPI(Offset, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)


        For Each oDataRow As DataRow In _relatedElements1.Rows

            Try
                Dim oElement As Element = CType(oDataRow("ElementObject"), Element)

                ' The level is resolved by name before the active-document check. If no level
                ' comes back, oLevel stays Nothing, and setting the elevation later fails inside
                ' its own Try.
                Dim oElementInfo As ElementInfo = New ElementInfo(oElement, True)
                oElementInfo.SetLevelObjectByName()
                Dim oLevel As Level = oElementInfo.LevelObject

                ' Elevation comes from INSTANCE_ELEVATION_PARAM, falls back to
                ' RBS_ELEC_FIXTURE_MOUNTING_HEIGHT, and stays 0 when neither is found.
                Dim oParameterObject As Object = ParameterUtils.GetParameterValue(oElement, BuiltInParameter.INSTANCE_ELEVATION_PARAM)

                If oParameterObject Is Nothing Then
                    oParameterObject = ParameterUtils.GetParameterValue(oElement, BuiltInParameter.RBS_ELEC_FIXTURE_MOUNTING_HEIGHT)
                End If

                Dim elementElevation As Double = 0
                If oParameterObject Is Nothing = False Then
                    elementElevation = CType(oParameterObject, Double)
                End If

                If ElementUtils.DocumentUtils.IsActiveUIDocument(uiApp, oElement.Document) = False Then Continue For

                If oElement.Location Is Nothing Then Continue For

                Dim locationObject As Location = oElement.Location

                If TypeOf locationObject Is LocationCurve = False Then Continue For

                Dim locationCurve As LocationCurve = CType(locationObject, LocationCurve)

                Dim curve As Curve = locationCurve.Curve

                If TypeOf curve Is Line = False Then Continue For

                ' Only lines reported as TriState.False go on; vertical and undetermined lines are
                ' skipped.
                If Geometry.LineUtils.IsLineVertical(CType(curve, Line)) <> TriState.False Then Continue For

                Dim VectorCurve As XYZ = Geometry.VectorUtils.GetVectorOfCurveByXY(curve)

                'For vertitcal face
                Dim vectorCurve2 As XYZ = VectorCurve.CrossProduct(New XYZ(0, 0, 1)).Normalize

                ' The same GetPointsOnLine_new helper as the vertical variant, here fed the
                ' converted spacing and an extension for both positions.
                Dim listOfInsertionPoints As List(Of XYZ) = GetPointsOnLine_new(curve, SEExtension_api, SEExtensionInt_api, IsArray, count, linearSpacing_api, justificationEnm, optSE:=SEExtensionOption.None)

                If listOfInsertionPoints Is Nothing = True Then Continue For

                For Each pointOfInsertion As XYZ In listOfInsertionPoints

                    ' The point is moved sideways, perpendicular to the line in XY, by the offset:
                    ' with perpendicular (0,-1,0) and offset 2 it moves 2 units in -Y.
                    Dim pointOfInsertionCorrected As XYZ = pointOfInsertion + vectorCurve2 * Offset_api
                    Dim oFamilyInstance As FamilyInstance = Nothing

                    ' Face- and ceiling-hosted families go through InsetElementCeiling, which
                    ' returns the instance through its last argument; other families are created
                    ' with the source element as host.
                    Dim familyHost As FamilyHostingBehavior = HostUtils.GetFamilyHostingBehavior(oFamilySymbol)
                    If familyHost = FamilyHostingBehavior.Face OrElse familyHost = FamilyHostingBehavior.Ceiling Then
                        InsetElementCeiling(uiApp, oFamilySymbol, pointOfInsertionCorrected, oFamilyInstance)
                    Else
                        oFamilyInstance = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(pointOfInsertionCorrected, oFamilySymbol, oElement, [Structure].StructuralType.NonStructural)
                    End If

                    ElementUtils.DocumentRefreshUtils.RegenerateDocument(uiApp)

                    ' This Continue For belongs to the inner loop, so a failed placement skips
                    ' only this point.
                    If oFamilyInstance Is Nothing = True Then Continue For
                    RotateFamilyInstance(oElement, oFamilyInstance, False)

                    Try
                        ' The elevation is set relative to the host's level: point Z 12, level
                        ' elevation 10 and Elevation_api 1 give 3. Failures, including a missing
                        ' level, are ignored.
                        ParameterUtils.SetParameterValue(oFamilyInstance, BuiltInParameter.INSTANCE_ELEVATION_PARAM, pointOfInsertionCorrected.Z - oLevel.Elevation + Elevation_api)
                    Catch ex As Exception

                    End Try

                    ' Regenerating again makes the rotation and elevation current before the pair
                    ' is recorded.
                    ElementUtils.DocumentRefreshUtils.RegenerateDocument(uiApp)

                    oElementSet.AddItem(oElement, oFamilyInstance)

                Next

            Catch ex As Exception

            End Try

        Next

    End Sub

#End Region


End Class
