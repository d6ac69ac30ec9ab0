' Extends the base insert-rules class with two placement steps for Revit elements: adjusting a
' list of layout points at their calculated start and end, and placing or updating radiators
' against elements taken from GetRows. CorrectEndPoints_121206 reads its mode from the shared
' _ruleParameterSet field, while the radiator routine is given its own rule parameter set as an
' argument. The radiator routine gathers the related elements, lets RadiatorParameters compute one
' data entry per element, places a new instance or retypes an existing one, writes hydraulic
' values onto it, and finally serializes the record of inserted radiators.
#Region " Import"

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Common.Serializations.RuleParameters
Imports ZenneNia.Extentions.Utilities
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementExtentions.StorageClasses
Imports ZenneNia.Extentions.InsertElements
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.Calculate.Heating
Imports ZenneNia.UnitUtilities
Imports System.Data
Imports TelveTor.ElementUtils
Imports TelveTor.Utilities
Imports TelveTor.MepUtils

Imports ZenneNia.Extentions

#End Region

Partial Public Class ElementInserRules
	Inherits Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

       Private _controler As InsertElementsControler
       ''' <summary>
       ''' Rule parameters read by CorrectEndPoints_121206. They must be assigned before that method
       ''' runs; otherwise the lookup throws, the Catch swallows it, and the points stay unchanged.
       ''' </summary>
       Public _ruleParameterSet As RuleParameterSet
       Public Rules As List(Of Rule)

       ''' <summary>
       ''' Adds or removes the two calculated end points in points according to the
       ''' SEExtensionOption rule, matching existing points within a tolerance of 0.001. Start and
       ''' end are handled independently by two loops of the same shape. An option that names only
       ''' the other end leaves this end untouched; for example, EXT_END_BY_LONG_EXT neither adds
       ''' nor removes a start point.
       ''' </summary>
       Private Sub CorrectEndPoints_121206(ByRef points As List(Of XYZ), ByVal startCalculatedPoint As XYZ, ByVal endCalculatedPoint As XYZ)
           Try
               ' If the parameter is missing, nothing is changed. A ValueString that is not an
               ' integer throws, and the Catch below swallows it.
               Dim ruleParameter = Me._ruleParameterSet.GetRuleParameter("SEExtensionOption")

               If Not ruleParameter Is Nothing Then

                   Dim seExtensionOption As SEExtensionOption = CType(CType(ruleParameter.ValueString, Integer), SEExtensionOption)

                   Do
                       ' The query is deferred, so it runs against the current list each time
                       ' Count or For Each reads it.
                       Dim start_points = From p In points Where p.IsAlmostEqualTo(startCalculatedPoint, 0.001)

                       ' With a long extension at the start, the calculated start must be present;
                       ' it is added only when no point already matches it.
                       If seExtensionOption = SEExtensionOption.EXT_BOTH_BY_LONG_EXT Or seExtensionOption = SEExtensionOption.EXT_START_BY_LONG_EXT Then 'both or start extension
                           If start_points.Count = 0 Then 'not found
                               points.Add(startCalculatedPoint)
                           End If
                       End If

                       ' With no extension or a short start extension, every point matching the
                       ' start must go.
                       If (seExtensionOption = SEExtensionOption.OPT_NONE Or seExtensionOption = SEExtensionOption.EXT_START_BY_SHORT_EXT) AndAlso start_points.Count > 0 Then 'remove start point
                           For Each p In start_points
                               points.Remove(p)
                               ' Only the first match is removed in each pass, and restarting the
                               ' loop rebuilds the query instead of continuing to enumerate a list
                               ' that was just changed. For example, two points within 0.001 of
                               ' the start are removed in two passes, and the third pass finds
                               ' none and exits.
                               Continue Do
                           Next
                       End If

                       ' Reached only when this pass removed nothing, which ends the start
                       ' handling.
                       Exit Do
                   Loop

                   ' Mirror of the start loop for endCalculatedPoint, driven by the END options.
                   Do
                       Dim end_points = From p In points Where p.IsAlmostEqualTo(endCalculatedPoint, 0.001)

                       If seExtensionOption = SEExtensionOption.EXT_BOTH_BY_LONG_EXT Or seExtensionOption = SEExtensionOption.EXT_END_BY_LONG_EXT Then 'both or end extension
                           If end_points.Count = 0 Then 'not found
                               points.Add(endCalculatedPoint)
                           End If
                       End If

                       If (seExtensionOption = SEExtensionOption.OPT_NONE Or seExtensionOption = SEExtensionOption.EXT_END_BY_SHORT_EXT) AndAlso end_points.Count > 0 Then 'remove end point
                           For Each p In end_points
                               points.Remove(p)
                               Continue Do
                           Next
                       End If

                       Exit Do
                   Loop
               End If

           Catch ex As Exception
           End Try
       End Sub


       ''' <summary>
       ''' Places or updates one radiator per element row from GetRows, using the data
       ''' RadiatorParameters computes, then writes factor, flow and pressure drops onto each
       ''' instance and persists the record of inserted radiators. Work is done only when the
       ''' symbol's document uses the imperial display unit system; oHostType chooses how new
       ''' instances are placed.
       ''' </summary>
       Private Sub InsetElementsUnderWindowsPower_new(ByVal uiApp As UIApplication, _
                                           ByVal oElementSet As InsertedElementData, _
                                           ByVal oFamilySymbol As FamilySymbol, _
                                           ByVal oRuleParameterSet As RuleParameterSet, _
                                           ByVal oHostType As String)

           Dim bTransactionStarted As Boolean = True
           Dim bTransactionIsManual As Boolean = False

           ' Stops before any work when the project information check fails.
           If Not Utilities.GlobalErrorHandler.IsProjectInformationAccesibile(oFamilySymbol.Document, True) Then Exit Sub

           Dim dblDistance As Double
           Dim dblElevation As Double
           Dim dblOffset As Double
           Dim strJustification As String
           Dim strLayoutDirection As String

           Dim radiatorHostType As ByCategory.RulesConfiguration.HostType = CType(-1, ByCategory.RulesConfiguration.HostType) '-1 - no matter

           Dim linkedDocumentsInformation As List(Of DocumentInfo)

           ' An empty or Nothing host type keeps -1, which selects the placement branch in the
           ' Select below.
           If Not String.IsNullOrEmpty(oHostType) Then
               radiatorHostType = TranslateHostTypeName(oHostType)
           End If


           ' The symbol's document must be the active one, because the rest of the method reads
           ' and writes through uiApp.ActiveUIDocument.Document.
           If Not DocumentUtils.IsActiveUIDocument(uiApp, oFamilySymbol.Document) Then
               UtilitiesVB.ShowMessage("message100")
               Exit Sub
           End If

           ' Any other display unit system skips the whole body, so nothing is placed or
           ' serialized.
           If oFamilySymbol.Document.DisplayUnitSystem = DisplayUnit.IMPERIAL Then
               Dim rows As List(Of DataRow) = Me.GetRows

               Dim radiatorRelatedElements As New List(Of Element)

               For Each row As DataRow In rows

                   Dim linkedElement = CType(row("ElementObject"), FamilyInstance)

                   ' An element from another document is rejected only when a specific host type
                   ' is set; with -1 it is accepted and processed.
                   If Not DocumentUtils.IsActiveUIDocument(oFamilySymbol.Document, linkedElement.Document) Then
                       If radiatorHostType <> -1 Then
                           UtilitiesVB.ShowMessage("message001")
                           Exit Sub
                       End If
                   End If

                   RadiatorParameters.AddWindow(radiatorRelatedElements, linkedElement)

               Next


               Dim radiatorParams = New RadiatorParameters(uiApp.ActiveUIDocument.Document)
               ' The same linked-document information is given to the data object, the persistence
               ' store and the placement call.
               linkedDocumentsInformation = DocumentInfo.GetLinkedDocumentsInformation(oFamilySymbol.Document)
               radiatorParams.LinkedDocumentInformationData = linkedDocumentsInformation
               radiatorParams.InsertedRadiatorDataPersistenceData = InsertedRadiatorDataPersistence.Init(uiApp.ActiveUIDocument.Document, linkedDocumentsInformation, True)

               Dim radiatorData As List(Of RadiatorParameters.InserRadiatorData) = Nothing
               Dim strLayoutRuleValue As String = oRuleParameterSet.GetValueString("LayoutRuleValue")
               ' The layout rule picks the minimal width percent and the two GetData flags. 2
               ' gives 0.75 with (True, False), 5 gives 0.65 with (True, False), 3 gives 0.75 with
               ' (True, True), and 4 gives 0.65 with (True, True). Any other value keeps the
               ' default percent and passes (False, False).
               If strLayoutRuleValue = "2" Then
                   radiatorParams.MinimalRadiatorWidthPercent = 0.75
                   radiatorData = radiatorParams.GetData(oFamilySymbol, radiatorRelatedElements, True, False)
               ElseIf strLayoutRuleValue = "5" Then
                   radiatorParams.MinimalRadiatorWidthPercent = 0.65
                   radiatorData = radiatorParams.GetData(oFamilySymbol, radiatorRelatedElements, True, False)
               ElseIf strLayoutRuleValue = "3" Then
                   radiatorParams.MinimalRadiatorWidthPercent = 0.75
                   radiatorData = radiatorParams.GetData(oFamilySymbol, radiatorRelatedElements, True, True)
               ElseIf strLayoutRuleValue = "4" Then
                   radiatorParams.MinimalRadiatorWidthPercent = 0.65
                   radiatorData = radiatorParams.GetData(oFamilySymbol, radiatorRelatedElements, True, True)

               Else
                   radiatorData = radiatorParams.GetData(oFamilySymbol, radiatorRelatedElements, False, False)
               End If

               ' Used below to push values from each related element onto its radiator; each
               ' Change call also marks _relatedElementsParametersChanged.
               Dim ptfamChanger = New ParameterChanger(Me._relatedElements1)

               For Each radiatorDataEntry As RadiatorParameters.InserRadiatorData In radiatorData

                   Dim radiatorFamilyInstance As FamilyInstance = Nothing

                   ' When no existing radiator was found for this entry, a new instance is placed
                   ' according to the host type; otherwise the found instance is reused.
                   If String.IsNullOrEmpty(radiatorDataEntry.FoundRadiatorUid) Then
                       Select Case radiatorHostType
                           Case ByCategory.RulesConfiguration.HostType.Spatial
                               Me.InsetUnderWindow2SpatialElement(uiApp, _
                                 radiatorDataEntry.RelatedElement,
                                 radiatorDataEntry.FamilySymbol,
                                 oElementSet,
                                 oRuleParameterSet,
                                 radiatorFamilyInstance)
                           Case -1
                               ' Rule values are read in display units and converted to API
                               ' lengths. Justification and LayoutDirection are stored as integer
                               ' strings and cast to their enums, so a non-numeric value throws
                               ' here, outside the per-entry Try.
                               dblDistance = oRuleParameterSet.GetValueDouble("SEExtension", 0)
                               dblElevation = oRuleParameterSet.GetValueDouble("Elevation", 0)
                               dblOffset = oRuleParameterSet.GetValueDouble("Offset", 0)
                               strJustification = oRuleParameterSet.GetValueString("Justification")
                               strLayoutDirection = oRuleParameterSet.GetValueString("LayoutDirection")

                               Dim dBl_Distances2API As Double = MyUnit.CovertToAPI(dblDistance, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
                               Dim dBl_DblElevation2API As Double = MyUnit.CovertToAPI(dblElevation, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
                               Dim dBl_dblOffset2API As Double = MyUnit.CovertToAPI(dblOffset, uiApp.ActiveUIDocument.Document, UnitType.UT_Length)
                               Dim eOption_Justification As Justification = CInt(strJustification)
                               Dim eOption_LayoutDirection As ByCategory.RulesConfiguration.LayoutDirection = CInt(strLayoutDirection)

                               Dim lineSymbolOffset As Line = Nothing

                               Me.InsetElements2Wall4SpatialElement(uiApp, _
                                   oElementSet, _
                                   radiatorDataEntry.FamilySymbol, _
                                   dBl_Distances2API, _
                                   dBl_DblElevation2API, _
                                   dBl_dblOffset2API, _
                                   eOption_Justification, _
                                   radiatorHostType, _
                                   eOption_LayoutDirection, _
                                   radiatorDataEntry, _
                                   radiatorFamilyInstance, lineSymbolOffset, linkedDocumentsInformation)

                               ' Regenerating around the rotation lets the rotation work on the
                               ' placed geometry and lets later parameter steps see the rotated
                               ' instance.
                               DocumentRefreshUtils.RegenerateDocument(uiApp)

                               ' Turns the instance by -π, a half turn, using lineSymbolOffset and
                               ' radiatorFamilyInstance as they stand after the placement call.
                               TransformationUtils.RotateFamilyInstanceAlongLocationLineAndHandOrientation(_uiApp, lineSymbolOffset, radiatorFamilyInstance, -Math.PI)

                               DocumentRefreshUtils.RegenerateDocument(uiApp)
                           ' These host types place nothing (1, point-based, is Spatial above), so
                           ' radiatorFamilyInstance stays Nothing for the steps below.
                           Case 0
                           Case 1
                           Case 2
                           Case 3
                       End Select
                   Else
                       ' Reuses the radiator already in the model: it is looked up by its unique
                       ' id and switched to the symbol chosen for this entry. If the lookup yields
                       ' nothing, the instance stays Nothing.
                       radiatorFamilyInstance = CType(CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, radiatorDataEntry.FoundRadiatorUid), FamilyInstance)
                       If Not radiatorFamilyInstance Is Nothing Then
                           ElementInfoUtils.ChangeTypeId(radiatorFamilyInstance, radiatorDataEntry.FamilySymbol.Id)
                       End If
                       DocumentRefreshUtils.RegenerateDocument(uiApp.ActiveUIDocument.Document)
                   End If

                   ' Everything from here is per entry. A failure abandons the remaining writes
                   ' for this radiator, and the loop moves on to the next entry.
                   Try
                       Dim radiatorInstanceParameters = New RadiatorParameters(radiatorFamilyInstance, True)

                       If Not ptfamChanger Is Nothing Then
                           ptfamChanger.Change(radiatorDataEntry.RelatedElement, radiatorFamilyInstance, True)
                           Me._relatedElementsParametersChanged = True
                       End If

                       radiatorParams.AddInsertedRadiatorData(
                           radiatorFamilyInstance,
                           radiatorDataEntry.RelatedElement,
                           Nothing)

                       ' Flow is derived from the recalculated power. The pressure drops below are
                       ' computed from this local value, so they still run if writing the Flow
                       ' parameter fails.
                       Dim flowValue As Double = radiatorInstanceParameters.GetFlow(radiatorDataEntry.RecalculatedPower)

                       Try
                           ' Each parameter write has its own Try, so one failing write does not
                           ' block the others.
                           ParameterUtils.SetParameterValue(radiatorFamilyInstance, RadiatorParameters.FactorTC_ParameterName, radiatorDataEntry.FactorTC)
                       Catch ex As Exception
                       End Try

                       Try


                           ParameterUtils.SetParameterValue(radiatorFamilyInstance, RadiatorParameters.Flow_ParameterName, flowValue)
                           Try
                               ' Regenerates after the flow write, before the pressure drops are
                               ' stored.
                               uiApp.ActiveUIDocument.Document.Regenerate()
                           Catch ex As Exception
                           End Try
                       Catch ex As Exception
                       End Try

                       Try
                           Dim PressureDropR As Double = radiatorInstanceParameters.GetPressureDropR(flowValue)
                           ParameterUtils.SetParameterValue(radiatorFamilyInstance, RadiatorParameters.PressureDropR_ParameterName, PressureDropR)
                       Catch ex As Exception
                       End Try

                       Try
                           Dim PressureDropV As Double = radiatorInstanceParameters.GetPressureDropV(flowValue)
                           ParameterUtils.SetParameterValue(radiatorFamilyInstance, RadiatorParameters.PressureDropV_ParameterName, PressureDropV)
                       Catch ex As Exception
                       End Try

                       Try
                           uiApp.ActiveUIDocument.Document.Regenerate()
                       Catch ex As Exception
                       End Try


                   Catch ex As Exception
                   End Try

               Next

               ' Stored once after all entries. An exception raised during placement, outside the
               ' per-entry Try, leaves the method before this point, and nothing is serialized.
               radiatorParams.InsertedRadiatorDataPersistenceData.Serialize(False)

           End If


       End Sub

   End Class
