' Builds room-boundary data in the active Revit document and uses it to place line-based family
' instances (plintus) along a room's walls. It also supplies helpers that list elements, family
' symbols, view-owned elements and levels as DataTables or sets. In AddPlintus the data flows
' through GetRoomsWalls1, which fills a calculation DataSet keyed by zaltezaId, then through
' SetWallZ, which adds each wall's vertical range. A per-wall loop then merges segments and
' collects gap sources via GetHostedObjectByLocationPoint, Check4HostedObject and
' GetHostedObjectByRoom, and turns them into gap intervals with the ProceedPlintus helpers.
' AddPlintusesByLines finally creates, numbers and mitres the instances; the DataSet tables and
' their zaltezaId links are the state all these steps share.
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports System.Windows.Forms
Imports ZenneNia.Extentions.Common.StorageClasses
Imports ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
Imports ZenneNia.UnitUtilities

Class MyBid

    ''' <summary>
    ''' Makes every data row shown or hidden at once. The grid's uncommitted new row is skipped
    ''' because WinForms refuses to hide that row and throws when asked to.
    ''' </summary>
    Friend Shared Sub SetAllRowsVisibe(ByRef dataGridView As DataGridView, visible As Boolean)
        For Each row As DataGridViewRow In dataGridView.Rows
            If row.IsNewRow Then
                Continue For
            End If
            row.Visible = visible
        Next
    End Sub

    ''' <summary>
    ''' Room is set to 1, so the implicit values are LessWall = 2 and CeilingHeight = 3.
    ''' </summary>
    Friend Enum WallCalculationMetod
        Room = 1
        LessWall
        CeilingHeight
    End Enum

    ''' <summary>
    ''' Returns a table named after the category with one Id and Name row per element the category
    ''' filter passes. The collector is not limited to instances, so element types in the category
    ''' are listed too.
    ''' </summary>
    Public Shared Function GetElements(ByVal oApplication As Autodesk.Revit.UI.UIApplication, ByVal oCategory As Autodesk.Revit.DB.Category) As System.Data.DataTable

        Dim ec As New ElementCategoryFilter(oCategory.Id)

        Dim dt As New System.Data.DataTable(oCategory.Name)
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")

        Dim collector As New FilteredElementCollector(oApplication.ActiveUIDocument.Document)
        For Each obj As Object In collector.WherePasses(ec)
            ' The collector yields Element objects typed as Object; the check guards the implicit
            ' cast below.
            If TypeOf obj Is Element Then
                Dim el As Element = obj
                dt.Rows.Add(el.Id.IntegerValue, el.Name)
            End If
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Lists one row per FamilySymbol of each family that has a category, optionally narrowed by
    ''' SelectedFamilySymbolsData. A symbol is kept when no item in Items rejects it. An empty Items
    ''' list therefore keeps every symbol, and an exception thrown while asking the items also keeps
    ''' it.
    ''' </summary>
    Public Shared Function GetFamilies(ByVal uiApp As UIApplication, Optional ByVal SelectedFamilySymbolsData As FamilySymbolsData = Nothing) As System.Data.DataTable
        Dim oDataTable As New System.Data.DataTable("AvailableComponets")
        oDataTable.Columns.Add("Id", GetType(System.Int32))
        oDataTable.Columns.Add("Family")
        oDataTable.Columns.Add("Type")
        oDataTable.Columns.Add("TypeMark")
        oDataTable.Columns.Add("HostType")
        oDataTable.Columns.Add("CategoryId", GetType(System.Int32))
        oDataTable.Columns.Add("CategoryName")

        Dim ect As New ElementClassFilter(GetType(Family))
        Dim collector As New FilteredElementCollector(uiApp.ActiveUIDocument.Document)
        For Each obj As Object In collector.WherePasses(ect)
            ' The Try wraps a whole family, so an exception drops that family's remaining symbols
            ' while rows already added for it stay in the table.
            Try
                If TypeOf obj Is Family Then
                    Dim oFamily As Family = obj
                    If oFamily.FamilyCategory IsNot Nothing Then
                        If oFamily.Symbols IsNot Nothing Then
                            For Each obj1 As Object In oFamily.Symbols
                                If TypeOf obj1 Is FamilySymbol Then
                                    Dim oFamilySymbol As FamilySymbol = obj1

                                    Dim dtRow As System.Data.DataRow = oDataTable.NewRow
                                    dtRow.Item("Id") = oFamilySymbol.Id.IntegerValue
                                    dtRow.Item("Family") = oFamily.Name
                                    dtRow.Item("Type") = oFamilySymbol.Name
                                    dtRow.Item("CategoryId") = oFamily.FamilyCategory.Id.IntegerValue
                                    dtRow.Item("CategoryName") = oFamily.FamilyCategory.Name

                                    ' The value is written to the TypeMark column only when it is
                                    ' stored as a string; otherwise the cell stays DBNull.
                                    Dim prmTypeMark As Parameter = oFamilySymbol.Parameter(CType(-1001405, BuiltInParameter))
                                    If prmTypeMark IsNot Nothing Then
                                        'A Type Mark value can be any text value, such as A or T-1.
                                        If prmTypeMark.StorageType = StorageType.String Then
                                            dtRow.Item("TypeMark") = prmTypeMark.AsString
                                        End If
                                    End If

                                    If SelectedFamilySymbolsData IsNot Nothing Then
                                        Try
                                            ' Any(Not allowed) = False means every item allowed
                                            ' the symbol. With items A allowing and B rejecting,
                                            ' Any returns True and the row is not added.
                                            If SelectedFamilySymbolsData.Items.Any(Function(x) Not x.AllowFamilySymbol(oFamilySymbol)) = False Then
                                                oDataTable.Rows.Add(dtRow)
                                            End If
                                        Catch ex As Exception
                                            oDataTable.Rows.Add(dtRow)
                                        End Try
                                    Else
                                        oDataTable.Rows.Add(dtRow)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        ' Only the DefaultView is sorted; Rows keeps insertion order, so consumers that want the
        ' Family, Type order must read or bind the view.
        oDataTable.DefaultView.Sort = "Family, Type"

        Return oDataTable
    End Function

    ''' <summary>
    ''' Places plintus instances along the straight boundary segments of one room and leaves gaps at
    ''' openings and adjoining elements. plintusOffset is the height above each segment's start Z
    ''' used for every range test, and it is also written to the new instances. trim narrows every
    ''' gap at both ends, so the boards reach trim further into each opening. Created instances are
    ''' registered in oElementSet against the room.
    ''' </summary>
    Public Shared Sub AddPlintus(ByVal uiApp As Autodesk.Revit.UI.UIApplication,
            ByVal oRoom As SpatialElement,
            ByVal oFamilySymbol As FamilySymbol,
              ByVal plintusOffset As Double,
            ByVal trim As Double,
            ByVal oElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData,
Optional ByVal oRuleParameterSet As ZenneNia.Extentions.Common.Serializations.RuleParameters.RuleParameterSet = Nothing)

        Dim zaltezaId As Integer = 0
        Dim dsDisplyData As DataSet
        Dim dsCalculation As DataSet
        Dim dtSelection As DataTable

        dsDisplyData = New DataSet("Data")
        dsCalculation = New DataSet("Calculation")
        ' GetRoomsWalls1 reads the room from the ElementObject column, so this one-row selection
        ' is the room being processed.
        dtSelection = New DataTable("Selection")
        dtSelection.Columns.Add("Id")
        dtSelection.Columns.Add("ElementObject", GetType(Element))
        Dim oRoomElement As Element = CollectorUtils.GetElement(oRoom.Document, oRoom.Id.IntegerValue)
        dtSelection.Rows.Add(oRoom.Id.IntegerValue, oRoomElement)

        If dtSelection IsNot Nothing Then
            ' GetRoomsWalls1 adds its tables to dsCalculation and dsDisplyData; both sets are new
            ' here, so its Tables.Add calls do not collide with existing names.
            Dim result As Boolean = GetRoomsWalls1(uiApp, dsDisplyData, dsCalculation, dtSelection, MyBid.WallCalculationMetod.Room)
            If result = False Then
                Exit Sub
            End If

            If oRuleParameterSet IsNot Nothing Then
                ' When the rule set's boolean under this key is true, RoomWalls.GetCurtainWalls
                ' writes into the Windows table, which GetHostedObjectByRoom later scans as a
                ' source of openings.
                Dim aaIncludeCurtainWalls As Boolean = oRuleParameterSet.GetValueBoolean(CStr(-1013367))
                If aaIncludeCurtainWalls Then
                    RoomWalls.GetCurtainWalls(uiApp, dsCalculation.Tables("Windows"), Nothing)
                End If
            End If

            ' GetHostedObjectByLocationPoint later looks for a NotHosted table in this same
            ' DataSet and uses it only if it is present.
            RoomWalls.SetNotHostedHolesData(uiApp, dsCalculation)
            ' Must run before the wall loop, because the loop reads the MinZ and MaxZ columns that
            ' SetWallZ creates.
            SetWallZ(uiApp, dsCalculation.Tables("Walls"))

            Dim lastElement As Boolean = False
            Dim oLinePrev As Line = Nothing
            Dim oFamilyInstancePrv As FamilyInstance = Nothing
            Dim oFamilyInstance As FamilyInstance = Nothing
            Dim prmHeight As Parameter = Nothing
            Dim oLine As Line = Nothing
            Dim oLinePrevNotConsist As Line = Nothing

            ' Collects the finished plintus lines of all walls in boundary order;
            ' AddPlintusesByLines numbers and joins them in this order.
            Dim plintusDataLines As New List(Of Line)
            Dim plintusDataFInstance As FamilyInstance = Nothing

            ' wallIndex is also advanced inside the body when following rows are merged, and VB
            ' honours that change, so merged rows are not visited again by this loop.
            For wallIndex As Integer = 0 To dsCalculation.Tables("Walls").Rows.Count - 1
                Dim dr As DataRow = dsCalculation.Tables("Walls").Rows(wallIndex)
                ' Only straight segments with a boundary element get boards. The test compares
                ' against the type name that GetRoomsWalls1 stores from Curve.ToString, so arc
                ' rows are skipped here.
                If dr("CurveType").ToString = "Autodesk.Revit.DB.Line" AndAlso Not IsDBNull(dr("WallId")) Then
                    Dim hostedObjects As New List(Of Object)
                    Dim lineStart As New XYZ(CDbl(dr("LineStartX")), CDbl(dr("LineStartY")), CDbl(dr("LineStartZ")))
                    Dim lineEnd As New XYZ(CDbl(dr("LineEndX")), CDbl(dr("LineEndY")), CDbl(dr("LineEndZ")))
                    Dim lineVector As XYZ = lineEnd - lineStart
                    Dim lvn As XYZ = lineVector.Normalize
                    ' Collects the gap sources of the first row of the run; the merge loop below
                    ' appends those of each row it absorbs.
                    GetHostedObjectByLocationPoint(dsCalculation.Tables("HostedObjects"), CInt(dr("zaltezaId")), CInt(dr("WallId")), hostedObjects, oRoom, plintusOffset, False)

                    ' Absorbs following rows of the same wall into one straight run. A row is
                    ' absorbed when the plintus height falls outside its wall's Z range by more
                    ' than 0.1, whatever its direction, or when its unit direction matches within
                    ' 0.001 on every axis. A different or missing WallId, or a turn, ends the run.
                    Do While wallIndex < dsCalculation.Tables("Walls").Rows.Count - 1
                        Dim drNext As DataRow = dsCalculation.Tables("Walls").Rows(wallIndex + 1)
                        ' IsDBNull is tested first so that CInt is never applied to the empty
                        ' WallId of an elementless segment.
                        If IsDBNull(drNext("WallId")) OrElse CInt(dr("WallId")) <> CInt(drNext("WallId")) Then
                            Exit Do
                        End If
                        Dim nextStart As New XYZ(CDbl(drNext("LineStartX")), CDbl(drNext("LineStartY")), CDbl(drNext("LineStartZ")))
                        Dim nextEnd As New XYZ(CDbl(drNext("LineEndX")), CDbl(drNext("LineEndY")), CDbl(drNext("LineEndZ")))
                        Dim nextVector As XYZ = nextEnd - nextStart
                        Dim nextVectorN As XYZ = nextVector.Normalize
                        Dim pointZ As Double = nextStart.Z + plintusOffset
                        ' Example: nextStart.Z = 0 and plintusOffset = 0.2 give pointZ = 0.2; with
                        ' MinZ = 0.5 the test 0.3 < 0.5 holds, so the row is merged even if it
                        ' turns.
                        If pointZ + 0.1 < CDbl(drNext("MinZ")) OrElse pointZ - 0.1 > CDbl(drNext("MaxZ")) Then
                            lineEnd = nextEnd
                            wallIndex = wallIndex + 1
                            GetHostedObjectByLocationPoint(dsCalculation.Tables("HostedObjects"), CInt(drNext("zaltezaId")), CInt(drNext("WallId")), hostedObjects, oRoom, plintusOffset, False)
                        Else
                            ' Example: lvn (1,0,0) against next direction (0.9999,0.0141,0)
                            ' differs by 0.0141 in Y, which exceeds 0.001, so the run stops there.
                            If Math.Abs(lvn.X - nextVectorN.X) < 0.001 AndAlso Math.Abs(lvn.Y - nextVectorN.Y) < 0.001 AndAlso Math.Abs(lvn.Z - nextVectorN.Z) < 0.001 Then
                                lineEnd = nextEnd
                                wallIndex = wallIndex + 1
                                GetHostedObjectByLocationPoint(dsCalculation.Tables("HostedObjects"), CInt(drNext("zaltezaId")), CInt(drNext("WallId")), hostedObjects, oRoom, plintusOffset, False)
                            Else
                                Exit Do
                            End If
                        End If
                    Loop

                    ' With gap sources present, the run is split into pieces between gap intervals
                    ' stored in plintusDt; each row holds a gap's start t1, its end t2 and t1's
                    ' distance from lineStart.
                    If hostedObjects.Count > 0 Then
                        Dim plintusDt As New DataTable
                        plintusDt.Columns.Add("t1x", GetType(System.Double))
                        plintusDt.Columns.Add("t1y", GetType(System.Double))
                        plintusDt.Columns.Add("t1z", GetType(System.Double))
                        plintusDt.Columns.Add("t2x", GetType(System.Double))
                        plintusDt.Columns.Add("t2y", GetType(System.Double))
                        plintusDt.Columns.Add("t2z", GetType(System.Double))
                        plintusDt.Columns.Add("DistanceLp0", GetType(System.Double))

                        ' The direction is recomputed because merging may have moved lineEnd.
                        lineVector = lineEnd - lineStart
                        lvn = lineVector.Normalize
                        ' The merged run is the line that hosted family instances are projected
                        ' onto in ProceedPlintus_FamilyInstance.
                        oLinePrev = LineUtils.NewLine(lineStart, lineEnd, True)

                        ' Family instances become gaps around their projected location; lines from
                        ' Check4HostedObject become gaps along their own extent. Other object
                        ' types are ignored.
                        For Each obj As Object In hostedObjects
                            If TypeOf obj Is FamilyInstance Then
                                ProceedPlintus_FamilyInstance(plintusDt, CType(obj, FamilyInstance), plintusOffset, oLinePrev, lvn, lineStart, trim)
                            ElseIf TypeOf obj Is Line Then
                                ProceedPlintus_Line(obj, lineStart, plintusDt, lvn, trim)
                            End If
                        Next
                        ' Sorting by distance from lineStart makes the walk below visit gaps from
                        ' the start of the run to its end.
                        plintusDt.DefaultView.Sort = "DistanceLp0"
                        Dim tpt1 As XYZ = Nothing
                        Dim tpt2 As XYZ = Nothing
                        Dim tpt0 As XYZ = lineStart
                        ' Each piece runs from the end of the previous gap (or lineStart) to the
                        ' next gap's start. It is kept only if it is longer than 0.001 and points
                        ' the same way as the run. Example on a run from x=0 to x=10 with gaps
                        ' [2,3] and [2.5,4]: 0→2 is kept; 3→2.5 points backward and is dropped;
                        ' the tail 4→10 is kept after the loop.
                        For Each drv1 As DataRowView In plintusDt.DefaultView
                            Dim dr1 As DataRow = drv1.Row

                            ' Every piece is flattened to the start Z of the first row of the run,
                            ' so pieces of a merged run share one elevation.
                            tpt1 = New XYZ(CDbl(dr1.Item("t1x")), CDbl(dr1.Item("t1y")), CDbl(dr("LineStartZ")))
                            If Math.Abs(tpt1.DistanceTo(tpt0)) > 0.001 Then
                                Dim vxyz As XYZ = (tpt1 - tpt0).Normalize
                                Dim vAngle As Double = lvn.AngleTo(vxyz)
                                If vAngle < (Math.PI / 2) Then
                                    Dim oLineX As Line = LineUtils.NewLine(tpt0, tpt1, True)
                                    plintusDataLines.Add(oLineX)
                                End If
                            End If
                            tpt0 = New XYZ(CDbl(dr1.Item("t2x")), CDbl(dr1.Item("t2y")), CDbl(dr("LineStartZ")))
                        Next
                        ' After the last gap, lineStart becomes that gap's end, and the remainder
                        ' up to lineEnd is added under the same length and direction tests.
                        lineStart = tpt0
                        If Math.Abs(lineEnd.DistanceTo(lineStart)) > 0.001 Then
                            Dim vxyz As XYZ = (lineEnd - lineStart).Normalize
                            Dim vAngle As Double = lvn.AngleTo(vxyz)
                            If vAngle < (Math.PI / 2) Then
                                Dim oLinex As Line = LineUtils.NewLine(lineStart, lineEnd, True)
                                plintusDataLines.Add(oLinex)
                            End If
                        End If
                    Else
                        ' Without gaps, the whole run is one piece. It is kept only when the
                        ' plintus height lies within the first row's wall Z range widened by 0.1.
                        oLinePrev = LineUtils.NewLine(lineStart, lineEnd, True)
                        Dim zOfHold As Double = lineStart.Z + plintusOffset
                        If Not (zOfHold + 0.1 < CDbl(dr("MinZ")) OrElse zOfHold - 0.1 > CDbl(dr("MaxZ"))) Then
                            plintusDataLines.Add(oLinePrev)
                        End If
                    End If
                End If
            Next

            ' All lines of all walls are created together, which lets the join pass match board
            ' ends across walls.
            AddPlintusesByLines(uiApp, plintusDataLines, oRoom, oFamilySymbol, plintusOffset, oElementSet)
        End If
    End Sub

    ''' <summary>
    ''' Collects the gap sources for one boundary row (zaltezaId) on wall iHostId. These are
    ''' qualified hosted elements from the table, lines derived from unhosted elements of the
    ''' room, and openings of the room on other walls. Results are appended; the caller's list
    ''' is never cleared here.
    ''' </summary>
    Public Shared Sub GetHostedObjectByLocationPoint(ByVal dtHostedObjects As System.Data.DataTable,
     ByVal zaltezaId As Integer, ByVal iHostId As Integer,
ByRef hostedObjects As List(Of Object),
ByRef room As SpatialElement,
            ByVal plintusOffset As Double,
            ByVal allowNullHost As Boolean)

        ' The shared DefaultView of the table is filtered and its RowFilter is restored to empty
        ' after the read; skipping the reset would hide rows from later readers of the same view.
        Dim dv As DataView = dtHostedObjects.DefaultView
        Dim rowFilter As String = "[zaltezaId] = {zaltezaId} AND [HostId]={HostId} AND [Qualified]=TRUE"

        ' The Integer is converted to text implicitly before the string replacement.
        rowFilter = rowFilter.Replace("{zaltezaId}", zaltezaId)
        rowFilter = rowFilter.Replace("{HostId}", iHostId.ToString)

        dv.RowFilter = rowFilter

        For Each drv As DataRowView In dv
            ' Each qualified hosted row contributes its element object, which AddPlintus later
            ' turns into a gap with ProceedPlintus_FamilyInstance.
            hostedObjects.Add(drv.Row.Item("HostedElement"))
        Next
        dv.RowFilter = ""

        If Not (dtHostedObjects.DataSet Is Nothing) Then
            If dtHostedObjects.DataSet.Tables.Contains("NotHosted") Then
                Dim dtNoHost As System.Data.DataTable = dtHostedObjects.DataSet.Tables("NotHosted")
                ' Only unhosted rows of this room with no host element are considered; these are
                ' tested against the boundary row geometrically.
                Dim dvNoHost As New DataView(dtNoHost, "RoomId=" + room.Id.IntegerValue.ToString + " AND FamilyInstanceHostElement IS NULL", "", DataViewRowState.CurrentRows)
                If dvNoHost.Count > 0 Then
                    If dtHostedObjects.DataSet.Tables.Contains("Walls") Then
                        Dim dtWalls As System.Data.DataTable = dtHostedObjects.DataSet.Tables("Walls")
                        Dim dvWall As New DataView(dtWalls, "zaltezaId=" + zaltezaId.ToString, "", DataViewRowState.CurrentRows)
                        ' zaltezaId is unique per Walls row, so exactly one match is expected.
                        ' Otherwise the unhosted pass is skipped.
                        If dvWall.Count = 1 Then
                            Dim drWall As DataRow = dvWall(0).Row
                            Dim oElementWall As Element = drWall("WallElement")
                            ' A boundary element that is not a Wall ends the whole method, so the
                            ' opening pass at the end is not run for this row either.
                            If Not TypeOf oElementWall Is Wall Then
                                Exit Sub
                            End If
                            Dim oWallMain As Wall = oElementWall

                            Dim t0 As New XYZ(CType(drWall.Item("LineStartX"), Double), CType(drWall.Item("LineStartY"), Double), CType(drWall.Item("LineStartZ"), Double))
                            Dim t3 As New XYZ(CType(drWall.Item("LineEndX"), Double), CType(drWall.Item("LineEndY"), Double), CType(drWall.Item("LineEndZ"), Double))
                            ' Every candidate is tested at the plintus height above this row's
                            ' start point.
                            Dim calculatingPointZ As Double = t0.Z + plintusOffset
                            For Each drvNoHost As DataRowView In dvNoHost
                                Dim elementNoHost As Element = drvNoHost.Item("FamilyInstanceElement")
                                ' An unhosted wall is used through its straight location line;
                                ' walls with curved or point locations are passed over.
                                If TypeOf elementNoHost Is Wall Then
                                    Dim oWall As Wall = elementNoHost
                                    If TypeOf oWall.Location Is LocationCurve Then
                                        Dim locationCurve As LocationCurve = oWall.Location
                                        If TypeOf locationCurve.Curve Is Line Then
                                            Dim oLineWall As Line = locationCurve.Curve
                                            Check4HostedObject(oWall, oWallMain, room, oLineWall, drWall, hostedObjects, calculatingPointZ)
                                        End If
                                    End If
                                ElseIf TypeOf elementNoHost Is FamilyInstance Then
                                    Dim oFI As FamilyInstance = CType(elementNoHost, FamilyInstance)
                                    ' A free-standing family instance is represented by a segment
                                    ' of its width centred on its location point along
                                    ' HandOrientation. Example: point (5,0,0), hand (1,0,0) and
                                    ' width 3 give the segment (3.5,0,0)–(6.5,0,0).
                                    If Not oFI.Location Is Nothing AndAlso Not oFI.HandOrientation Is Nothing Then
                                        Dim vn As XYZ = oFI.HandOrientation.Normalize
                                        If TypeOf oFI.Location Is LocationPoint Then
                                            Dim oLP As LocationPoint = oFI.Location
                                            Dim wallHeight As Double = 0
                                            Dim wallWidth As Double = 0
                                            RoomWalls.GetWidthAndHeight(oFI, wallWidth, wallHeight)

                                            If wallWidth > 0.001 Then
                                                Dim t1 As XYZ = oLP.Point
                                                Dim t11 As XYZ = t1 + vn * wallWidth / 2
                                                Dim t12 As XYZ = t1 + vn * wallWidth / 2 * -1

                                                Dim lineWall As Line = LineUtils.NewLineBound(t11, t12)
                                                Dim oFIx As Element = oFI
                                                ' The added 3 widens the distance tolerance used for
                                                ' family instances beyond the main wall's width.
                                                Check4HostedObject(oFIx, oWallMain, room, lineWall, drWall, hostedObjects, calculatingPointZ, 3)
                                                oFI = CType(oFIx, FamilyInstance)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If

        ' Openings that belong to this room but sit on other walls are checked against the same
        ' row.
        GetHostedObjectByRoom(dtHostedObjects.DataSet, zaltezaId, plintusOffset, hostedObjects)
    End Sub

    ''' <summary>
    ''' Tests one candidate line against boundary row dr and, when it touches that row at height
    ''' calculatingPointZ, appends the covered stretch of the row as a Line. The candidate's
    ''' bounding box must span calculatingPointZ. Its endpoints are flattened to that height and
    ''' projected onto the row's line. A candidate counts as touching when it lies within the main
    ''' wall's width plus WallWidthAddition of the row.
    ''' </summary>
    Private Shared Sub Check4HostedObject(ByRef oWallHosted As Element,
                ByRef oWallMain As Wall,
                ByRef room As SpatialElement,
        oLine As Line,
        ByRef dr As DataRow,
        ByRef hostedObjects As List(Of Object),
        calculatingPointZ As Double,
         Optional WallWidthAddition As Double = 0)

        Dim bb As BoundingBoxXYZ = oWallHosted.BoundingBox(Nothing)
        ' Elements without a bounding box cannot be height-tested and add nothing.
        If bb Is Nothing Then
            Exit Sub
        End If

        ' The 0.001 margins let a box whose bottom or top sits exactly at the plintus height still
        ' count.
        If bb.Min.Z - 0.001 < calculatingPointZ AndAlso bb.Max.Z + 0.001 > calculatingPointZ Then
            Dim wallWidth As Double = oWallMain.Width + WallWidthAddition

            Dim t0 As XYZ = New XYZ(dr.Item("LineStartX"), dr.Item("LineStartY"), calculatingPointZ)
            Dim t3 As XYZ = New XYZ(dr.Item("LineEndX"), dr.Item("LineEndY"), calculatingPointZ)

            Dim line As Line = LineUtils.NewLineBound(t0, t3)

            Dim vnR As XYZ = (line.GetEndPoint(1) - line.GetEndPoint(0)).Normalize()

            Dim LineL1L2 As XYZ = New XYZ(oLine.GetEndPoint(0).X, oLine.GetEndPoint(0).Y, calculatingPointZ)
            Dim LineL3L4 As XYZ = New XYZ(oLine.GetEndPoint(1).X, oLine.GetEndPoint(1).Y, calculatingPointZ)

            Dim pt1pj As XYZ = ProjectionUtils.GetPointProjected(line, LineL1L2)
            Dim pt2pj As XYZ = ProjectionUtils.GetPointProjected(line, LineL3L4)

            ' Projections that coincide mean the candidate is perpendicular to the row, and a
            ' zero-length gap is not recorded.
            If Math.Abs(pt1pj.DistanceTo(pt2pj)) < 0.001 Then
                Exit Sub
            End If
            Dim t1 As XYZ = Nothing
            Dim t2 As XYZ = Nothing

            ' An endpoint counts when its perpendicular distance to the row is below the
            ' tolerance; one such endpoint is enough to record the gap.
            If LineL1L2.DistanceTo(pt1pj) < wallWidth Then
                t1 = pt1pj
            End If
            If LineL3L4.DistanceTo(pt2pj) < wallWidth Then
                t2 = pt2pj
            End If

            If Not (t1 Is Nothing) Or Not (t2 Is Nothing) Then

                Dim addedLine As Line = Nothing

                Dim d1 As Double = t0.DistanceTo(pt1pj)
                Dim d2 As Double = t0.DistanceTo(pt2pj)

                ' The gap line is oriented so that endpoint 0 is the end nearer the row start t0;
                ' ProceedPlintus_Line relies on this when it trims from endpoint 0 forward.
                If d1 < d2 Then
                    addedLine = LineUtils.NewLineBound(pt1pj, pt2pj)
                Else
                    addedLine = LineUtils.NewLineBound(pt2pj, pt1pj)
                End If

                hostedObjects.Add(addedLine)
            Else
                ' When neither endpoint is near the row, the distance is measured the other way,
                ' from the projected points back onto the candidate line. A gap is recorded only
                ' if both of those distances are within the tolerance.
                Dim lineWall As Line = LineUtils.NewLineBound(LineL1L2, LineL3L4)
                Dim pt1Wall As XYZ = ProjectionUtils.GetPointProjected(lineWall, pt1pj)
                Dim pt2Wall As XYZ = ProjectionUtils.GetPointProjected(lineWall, pt2pj)
                Dim dist1 As Double = pt1Wall.DistanceTo(pt1pj)
                Dim dist2 As Double = pt2Wall.DistanceTo(pt2pj)
                If dist1 < wallWidth And dist2 < wallWidth Then
                    Dim dist3 As Double = t0.DistanceTo(pt1Wall)
                    Dim dist4 As Double = t0.DistanceTo(pt2Wall)
                    Dim addedLine As Line = Nothing

                    If dist3 < dist4 Then
                        addedLine = LineUtils.NewLineBound(pt1pj, pt2pj)
                    Else
                        addedLine = LineUtils.NewLineBound(pt2pj, pt1pj)
                    End If

                    hostedObjects.Add(addedLine)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Locates the single Walls row for zaltezaId and checks the room's Windows, Doors and
    ''' GenericModels tables for openings on other walls that reach this row. The row must hold a
    ''' Wall element; otherwise nothing is added. The test height is the row's start Z plus
    ''' plintusOffset.
    ''' </summary>
    Private Shared Sub GetHostedObjectByRoom(ByRef oDataSet As System.Data.DataSet,
                           ByVal zaltezaId As Integer,
            ByVal plintusOffset As Double,
                           ByRef hostedObjects As List(Of Object))
        If oDataSet.Tables.Contains("Walls") = False Then
            Exit Sub
        End If
        Dim dt As System.Data.DataTable = oDataSet.Tables("Walls")
        Dim dv As New DataView(dt, "zaltezaId=" + zaltezaId.ToString, "", DataViewRowState.CurrentRows)
        ' Zero rows or several rows with this zaltezaId leave hostedObjects unchanged.
        If dv.Count = 1 Then
            Dim row As DataRow = dv(0).Row

            Dim oElementWall As Element = row("WallElement")
            If Not TypeOf oElementWall Is Wall Then
                Exit Sub
            End If

            Dim oWallMain As Wall = oElementWall

            Dim t0 As New XYZ(CType(row.Item("LineStartX"), Double), CType(row.Item("LineStartY"), Double), CType(row.Item("LineStartZ"), Double))
            Dim t3 As New XYZ(CType(row.Item("LineEndX"), Double), CType(row.Item("LineEndY"), Double), CType(row.Item("LineEndZ"), Double))

            Dim calculatingPointZ As Double = t0.Z + plintusOffset

            ' The three tables are scanned in turn with the same row and height, so gaps from all
            ' of them accumulate in the one list.
            Dim dtWindows As System.Data.DataTable = oDataSet.Tables("Windows")
            GetHostedObjectByRoom(dtWindows, row, oWallMain, hostedObjects, calculatingPointZ)
            Dim dtDoors As System.Data.DataTable = oDataSet.Tables("Doors")
            GetHostedObjectByRoom(dtDoors, row, oWallMain, hostedObjects, calculatingPointZ)
            Dim dtGenericModel As System.Data.DataTable = oDataSet.Tables("GenericModels")
            GetHostedObjectByRoom(dtGenericModel, row, oWallMain, hostedObjects, calculatingPointZ)

        End If
    End Sub

    ''' <summary>
    ''' Scans one table of openings for rows tied to the row's room by from-room, to-room or room
    ''' UniqueId and hosted on any wall other than this row's. Each opening becomes a width-long
    ''' segment through its location point along HandOrientation. That segment is passed to
    ''' Check4HostedObject with the tolerance widened by 3.
    ''' </summary>
    Private Shared Sub GetHostedObjectByRoom(ByRef oDataTable As System.Data.DataTable,
                               ByRef oDataRow As System.Data.DataRow,
                                ByVal oWallMain As Wall,
                               ByRef hostedObjects As List(Of Object),
                               ByVal calculatingPointZ As Double)

        Dim modifiedCalculatingPointZ As Double
        ' The row must carry RoomElement and WallElement; rows written by GetRoomsWalls1 for
        ' boundary elements hold both.
        Dim room As SpatialElement = oDataRow("RoomElement")
        Dim oWall As Wall = oDataRow("WallElement")

        Dim uidRoom As String = room.UniqueId
        Dim wallId As Integer = oDataRow.Item("WallId")

        ' The UniqueId is quoted as a string literal in the filter, while the wall id is compared
        ' as a number.
        Dim rowFilter As String = "(FromRoomUid='{Uid}' OR ToRoomUid='{Uid}' OR RoomUid='{Uid}') AND HostId<>{WallId}"
        rowFilter = rowFilter.Replace("{Uid}", uidRoom)
        rowFilter = rowFilter.Replace("{WallId}", wallId.ToString)
        Dim dv As New DataView(oDataTable, rowFilter, "", DataViewRowState.CurrentRows)

        modifiedCalculatingPointZ = 0

        If dv.Count > 0 Then
            For Each rowView As DataRowView In dv
                Dim oElement As Element = rowView.Row.Item("ElementObject")
                If TypeOf oElement Is FamilyInstance Then
                    Dim oFI As FamilyInstance = CType(oElement, FamilyInstance)

                    If Not oFI.Location Is Nothing AndAlso Not oFI.HandOrientation Is Nothing Then
                        Dim vn As XYZ = oFI.HandOrientation.Normalize

                        If TypeOf oFI.Location Is LocationPoint Then
                            Dim oLP As LocationPoint = oFI.Location
                            Dim wallHeight As Double = 0
                            Dim wallWidth As Double = 0
                            Dim pointZ As Double? = Nothing
                            ' The width comes from RoomWalls.GetWidthAndHeightInWall. A width of
                            ' 0.001 or less skips the opening, because it would give a degenerate
                            ' segment.
                            RoomWalls.GetWidthAndHeightInWall(oWall, oFI, room, wallWidth, wallHeight, oDataRow, pointZ, 3)
                            If wallWidth > 0.001 Then
                                Dim t1 As XYZ = oLP.Point
                                Dim t11 As XYZ = t1 + vn * wallWidth / 2
                                Dim t12 As XYZ = t1 + vn * wallWidth / 2 * -1

                                Dim lineWall As Line = LineUtils.NewLineBound(t11, t12)
                                Dim oFIx As Element = oFI
                                Check4HostedObject(oFIx, oWallMain, room, lineWall, oDataRow, hostedObjects, calculatingPointZ, 3)
                                oFI = CType(oFIx, FamilyInstance)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds MinZ and MaxZ columns and fills them from each wall element's bounding box. Every row
    ''' sharing a WallId gets the same range, that of the whole element rather than the segment.
    ''' Calling this twice on one table throws, because a column name cannot be added twice.
    ''' </summary>
    Public Shared Sub SetWallZ(ByVal uiApp As Autodesk.Revit.UI.UIApplication,
                         ByRef dtWalls As System.Data.DataTable,
                          Optional ByVal linkedDocument As Document = Nothing)

        dtWalls.Columns.Add("MinZ", GetType(System.Double))
        dtWalls.Columns.Add("MaxZ", GetType(System.Double))

        ' One entry per WallId with its WallElement, so each element's bounding box is read once.
        Dim dtWallElements As System.Data.DataTable = MyDataSet.GetDistinct(dtWalls, "WallId", New String() {"WallElement"})

        Dim dv As DataView

        For Each dr1 As DataRow In dtWallElements.Rows
            ' Rows of elementless segments have no WallId and keep DBNull in both new columns.
            If TypeOf dr1.Item("WallId") Is DBNull Then
                Continue For
            End If
            Dim oWall As Element = dr1.Item("WallElement")
            Dim bbox As BoundingBoxXYZ = oWall.BoundingBox(Nothing)
            ' Walls without a bounding box also leave their rows' MinZ and MaxZ as DBNull.
            If bbox Is Nothing Then
                Continue For
            End If
            dv = New DataView(dtWalls, "WallId=" + CInt(dr1.Item("WallId")).ToString, "", DataViewRowState.CurrentRows)
            For Each dr2 As DataRowView In dv
                dr2.Item("MinZ") = bbox.Min.Z
                dr2.Item("MaxZ") = bbox.Max.Z
            Next
        Next

    End Sub

    ''' <summary>
    ''' Creates one instance of oFamilySymbol per line on the room's level and registers it in
    ''' oElementSet. Every angle is first set square, then parameters and numbers 1..n are written
    ''' in list order. Finally, ends that meet are mitred. Creating elements and regenerating
    ''' require an open transaction in the caller.
    ''' </summary>
    Public Shared Sub AddPlintusesByLines(ByVal uiApp As Autodesk.Revit.UI.UIApplication,
                            ByVal lineList As List(Of Line),
                            ByVal oRoom As SpatialElement,
                            ByVal oFamilySymbol As FamilySymbol,
                              ByVal plintusOffset As Double,
                            ByVal oElementSet As TelveTor.ElementExtentions.StorageClasses.InsertedElementData)

        Dim tmFamilyInstance As FamilyInstance

        Dim RoomNumber As String = oRoom.Number
        Dim RoomName As String = oRoom.Name

        Dim plintusData As New List(Of zaltezaPlintusData)
        Dim zaltezaNumber As Integer = 0
        For Each tmLine As Line In lineList
            zaltezaNumber = zaltezaNumber + 1
            tmFamilyInstance = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(tmLine, oFamilySymbol, oRoom.Level, StructuralType.NonStructural)
            Try
                ' Failures of Regenerate are swallowed so that one bad instance does not stop the
                ' remaining lines.
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try

            oElementSet.AddItem(oRoom, tmFamilyInstance)

            ' Square defaults are written before the join pass, so any end that finds no partner
            ' stays at π/2.
            SetPlintusAnglesDefault(tmFamilyInstance)

            Dim plintusitem As New zaltezaPlintusData
            plintusitem.Line = tmLine
            plintusitem.FamilyInstance = tmFamilyInstance

            plintusitem.Number = zaltezaNumber
            plintusitem.RoomNumber = RoomNumber
            plintusitem.RoomName = RoomName
            plintusitem.Offset = plintusOffset
            plintusData.Add(plintusitem)
        Next
        Try
            uiApp.ActiveUIDocument.Document.Regenerate()
        Catch ex As Exception

        End Try

        ' Parameters are set only after all instances exist and the document has been regenerated
        ' once more.
        For Each element As zaltezaPlintusData In plintusData

            SetParameters(element.FamilyInstance, element.Number, element.RoomNumber, element.RoomName, plintusOffset)

            Dim elementStartPoint As XYZ = element.Line.GetEndPoint(0)

            ' Finds boards whose end point lies within 0.01 of this board's start. Example: A runs
            ' (0,0)→(5,0) and B runs (5,0)→(5,4); for B the query returns A, so B's start and A's
            ' end are mitred together.
            Dim t20 = From item In plintusData
                      Let startPoint = item.Line.GetEndPoint(0)
                      Let endPoint = item.Line.GetEndPoint(1)
                      Let distance = elementStartPoint.DistanceTo(endPoint)
                      Where distance < 0.01
                      Order By distance
                      Select item, distance

            ' The join is made only when exactly one board ends there; with no match, or several,
            ' the square defaults stay.
            If t20.Count = 1 Then
                For Each tuple1 In t20
                    ' CheckContinuos is False because the query has already established that the
                    ' ends meet.
                    SetPlintusAngles(element.FamilyInstance, tuple1.item.FamilyInstance, element.Line, tuple1.item.Line, False)
                    Exit For
                Next
            End If
        Next

        Try
            uiApp.ActiveUIDocument.Document.Regenerate()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the height offset and the Number, RoomName and RoomNumber parameters when they exist
    ''' with the expected storage type; the material is written only for a materialId above zero.
    ''' Parameter.Set with a Double takes Revit internal units, so vzPlintusOffset must already be
    ''' in internal units.
    ''' </summary>
    Private Shared Sub SetParameters(
      ByVal oFamilyInstance As FamilyInstance,
      ByRef nbr As Integer,
      ByVal RoomNumber As String, ByVal RoomName As String,
      ByVal vzPlintusOffset As Double,
      Optional ByVal materialId As Integer = -1)

        Dim prmHeightOffset As Parameter
        Dim prmValue As Parameter = Nothing

        prmHeightOffset = oFamilyInstance.Parameter(CType(-1001364, BuiltInParameter))
        If prmHeightOffset Is Nothing = False Then
            prmHeightOffset.Set(vzPlintusOffset)
        End If

        ' These parameters are looked up by name, so the family must define them with exactly
        ' these names; otherwise they are silently left unset.
        prmValue = oFamilyInstance.Parameter("Number")
        If prmValue IsNot Nothing Then
            If prmValue.StorageType = StorageType.Integer Then
                prmValue.Set(nbr)
            End If
        End If
        prmValue = oFamilyInstance.Parameter("RoomName")
        If prmValue IsNot Nothing Then
            If prmValue.StorageType = StorageType.String Then
                prmValue.Set(RoomName)
            End If
        End If
        prmValue = oFamilyInstance.Parameter("RoomNumber")
        If prmValue IsNot Nothing Then
            If prmValue.StorageType = StorageType.String Then
                prmValue.Set(RoomNumber)
            End If
        End If
        ' Any exception while looking up or setting the material is swallowed, and the other
        ' values set above remain.
        Try
            If materialId > 0 Then
                prmValue = oFamilyInstance.Parameter("Wall Material")
                If prmValue IsNot Nothing Then
                    If prmValue.StorageType = StorageType.ElementId Then
                        Dim oElement As Element = CollectorUtils.GetElement(oFamilyInstance.Document, materialId)
                        If oElement IsNot Nothing Then
                            prmValue.Set(oElement.Id)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets all four end-angle parameters to π/2 radians, a square cut, on each that exists as a
    ''' Double.
    ''' </summary>
    Private Shared Sub SetPlintusAnglesDefault(ByVal oFamilyInstance As FamilyInstance)
        Dim prmAngle As Parameter = Nothing

        prmAngle = oFamilyInstance.Parameter("StartLeft")
        If prmAngle IsNot Nothing Then
            If prmAngle.StorageType = StorageType.Double Then
                prmAngle.Set(Math.PI / 2) ' 90 / 1.57
            End If
        End If

        prmAngle = oFamilyInstance.Parameter("StartRight")
        If prmAngle IsNot Nothing Then
            If prmAngle.StorageType = StorageType.Double Then
                prmAngle.Set(Math.PI / 2) '90 / 1.57
            End If
        End If

        prmAngle = oFamilyInstance.Parameter("EndLeft")
        If prmAngle IsNot Nothing Then
            If prmAngle.StorageType = StorageType.Double Then
                prmAngle.Set(Math.PI / 2) '90 / 1.57
            End If
        End If

        prmAngle = oFamilyInstance.Parameter("EndRight")
        If prmAngle IsNot Nothing Then
            If prmAngle.StorageType = StorageType.Double Then
                prmAngle.Set(Math.PI / 2) '90 / 1.57
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mitres the joint where oLinePev's end meets oLine's start. With θ the angle from the current
    ''' direction to the reversed previous direction, measured about -Z, the current board gets
    ''' StartLeft = π − θ/2 and StartRight = θ/2. The previous board gets the same values as EndLeft
    ''' and EndRight, so left and right always add up to π.
    ''' </summary>
    Private Shared Sub SetPlintusAngles(ByVal oFamilyInstance As FamilyInstance,
        ByVal oFamilyInstancePrev As FamilyInstance,
        ByRef oLine As Line, ByRef oLinePev As Line,
        Optional ByVal CheckContinuos As Boolean = True,
        Optional ByRef isLastElement As Boolean = False)

        Dim prmAngle As Parameter = Nothing

        If oLinePev Is Nothing Then
            Exit Sub
        End If

        ' With CheckContinuos, a previous end farther than 0.001 from the current line marks
        ' isLastElement and leaves both boards unchanged.
        If (CheckContinuos) AndAlso (Math.Abs(oLine.Distance(oLinePev.GetEndPoint(1))) > 0.001) Then
            isLastElement = True
            Exit Sub
        End If

        ' If StartLeft is missing or not a Double, neither board is changed at all, including the
        ' previous one.
        prmAngle = oFamilyInstance.Parameter("StartLeft")
        If prmAngle IsNot Nothing AndAlso prmAngle.StorageType = StorageType.Double Then

            Dim babc1 As XYZ = oLine.GetEndPoint(1) - oLine.GetEndPoint(0)
            Dim babc2 As XYZ = oLinePev.GetEndPoint(0) - oLinePev.GetEndPoint(1)

            ' Straight continuation: (1,0,0) against reversed (-1,0,0) gives θ = π and both angles
            ' π/2. A turn from +X to +Y: (0,1,0) against (-1,0,0) about -Z gives θ = 3π/2, so
            ' StartLeft = π/4 and StartRight = 3π/4.
            Dim angleBetwen As Double = babc1.Normalize.AngleOnPlaneTo(babc2.Normalize(), New XYZ(0, 0, -1))
            Dim angle1 As Double = (((Math.PI * 2) - angleBetwen) / 2)

            Dim ox2 As Double = angleBetwen / 2
            prmAngle.Set(angle1)

            prmAngle = oFamilyInstance.Parameter("StartRight")
            If prmAngle IsNot Nothing AndAlso prmAngle.StorageType = StorageType.Double Then
                Dim ox3 As Double = ox2
                prmAngle.Set(ox3)
            End If
            If oFamilyInstancePrev Is Nothing = False Then
                prmAngle = oFamilyInstancePrev.Parameter("EndLeft")
                If prmAngle IsNot Nothing AndAlso prmAngle.StorageType = StorageType.Double Then
                    prmAngle.Set(angle1)

                End If

                prmAngle = oFamilyInstancePrev.Parameter("EndRight")
                If prmAngle IsNot Nothing AndAlso prmAngle.StorageType = StorageType.Double Then
                    Dim ox3 As Double = ox2
                    prmAngle.Set(ox3)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns one hosted family instance into a gap interval on run oLine, if its height band
    ''' contains plintusOffset. The band runs from the parameter value minus 0.1 to the value plus
    ''' the element height. Example: value 0, height 2 and offset 0.2 give the band (−0.1, 2), so
    ''' the gap is made. With the parameter missing or not a Double, no height test is done.
    ''' </summary>
    Private Shared Sub ProceedPlintus_FamilyInstance(ByRef dt As System.Data.DataTable,
                                   ByVal hostedObject As FamilyInstance,
                                   ByVal plintusOffset As Double,
                                   ByRef oLine As Line,
                                   ByRef lvn As XYZ, ByRef lp0 As XYZ,
                                   ByVal trim As Double)

        Dim [oF] As Element = hostedObject
        Dim oFI As FamilyInstance
        Dim prmValue As Parameter = Nothing

        Dim t1 As XYZ
        Dim t2 As XYZ
        Dim oDataRow As DataRow

        oFI = hostedObject

        If oFI IsNot Nothing Then
            prmValue = oFI.Parameter(CType(-1001361, BuiltInParameter))
            If prmValue IsNot Nothing Then
                If prmValue.StorageType = StorageType.Double Then
                    Dim z1 As Double = (prmValue.AsDouble) - 0.1
                    Dim fHeight As Double = 0
                    Dim fWidth As Double = 0
                    RoomWalls.GetWidthAndHeight(oFI, fWidth, fHeight)

                    Dim z2 As Double = z1 + fHeight + 0.1
                    If Not (plintusOffset < z2 AndAlso plintusOffset > z1) Then Exit Sub
                End If
            End If

            If Not [oF].Location Is Nothing Then
                If TypeOf [oF].Location Is LocationPoint Then
                    Dim oLP As LocationPoint
                    oLP = [oF].Location
                    ' Projecting onto the bounded run gives the gap centre pp1; a failed
                    ' projection adds no gap.
                    Dim oIR As IntersectionResult = oLine.Project(oLP.Point)
                    If Not oIR Is Nothing Then
                        Dim pp1 As XYZ = oIR.XYZPoint
                        If pp1 IsNot Nothing Then
                            Dim fHeight As Double = 0
                            Dim fWidth As Double = 0
                            RoomWalls.GetWidthAndHeight(oFI, fWidth, fHeight)
                            Dim wallThickness2 As Double = (fWidth / 2)

                            ' Example: pp1 four units along the run, width 3 and trim 0.1 give a
                            ' gap from 2.6 to 5.4 along lvn.
                            t1 = pp1 - (lvn * wallThickness2) + (lvn * trim)
                            t2 = pp1 + (lvn * wallThickness2) - (lvn * trim)

                            oDataRow = dt.NewRow
                            oDataRow("t1x") = t1.X
                            oDataRow("t1y") = t1.Y
                            oDataRow("t1z") = t1.Z
                            oDataRow("t2x") = t2.X
                            oDataRow("t2y") = t2.Y
                            oDataRow("t2z") = t2.Z
                            ' This distance is the sort key AddPlintus uses to walk the gaps in
                            ' order.
                            oDataRow("DistanceLp0") = lp0.DistanceTo(t1)
                            dt.Rows.Add(oDataRow)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns a gap line from Check4HostedObject into an interval trimmed by trim at both ends.
    ''' Endpoint 0 is taken as the end nearer the run start; Check4HostedObject builds its lines
    ''' that way. Example: a gap from 2 to 5 with trim 0.1 becomes 2.1 to 4.9.
    ''' </summary>
    Private Shared Sub ProceedPlintus_Line(ByRef line As Line, ByVal lp0 As XYZ,
                            ByRef dt As System.Data.DataTable,
                            ByVal lvn As XYZ, ByVal trim As Double)
        Dim t1 As XYZ = line.GetEndPoint(0) + (lvn * trim)
        Dim t2 As XYZ = line.GetEndPoint(1) - (lvn * trim)
        Dim oDataRow As DataRow = dt.NewRow
        oDataRow("t1x") = t1.X
        oDataRow("t1y") = t1.Y
        oDataRow("t1z") = t1.Z
        oDataRow("t2x") = t2.X
        oDataRow("t2y") = t2.Y
        oDataRow("t2z") = t2.Z
        oDataRow("DistanceLp0") = lp0.DistanceTo(t1)
        dt.Rows.Add(oDataRow)
    End Sub

    ''' <summary>
    ''' Lists every FamilySymbol of categorised families in each document returned by
    ''' DocumentUtils.GetAllDocuments, storing the symbol object itself in ElementObject. Element
    ''' ids are unique only within a document, so rows from different documents can share an Id.
    ''' </summary>
    Public Shared Function GetFamilySymbolsData(ByVal uiApp As Autodesk.Revit.UI.UIApplication) As System.Data.DataTable

        Dim oDataTable As New System.Data.DataTable("AvailableComponets")
        oDataTable.Columns.Add("ID", GetType(System.Int32))
        oDataTable.Columns.Add("Family")
        oDataTable.Columns.Add("Type")
        oDataTable.Columns.Add("FamilyAndType")
        oDataTable.Columns.Add("TypeMark")
        oDataTable.Columns.Add("ElementObject")

        Dim docs As List(Of Document) = DocumentUtils.GetAllDocuments(uiApp.ActiveUIDocument.Document)

        For Each doc As Document In docs
            Dim ect As New ElementClassFilter(GetType(Family))

            Dim collector As New FilteredElementCollector(doc)
            For Each obj As Object In collector.WherePasses(ect)
                Try
                    If TypeOf obj Is Family Then
                        Dim oFamily As Family = obj
                        If oFamily.FamilyCategory IsNot Nothing Then
                            If oFamily.Symbols IsNot Nothing Then
                                For Each obj1 As Object In oFamily.Symbols
                                    If TypeOf obj1 Is FamilySymbol Then
                                        Dim oFamilySymbol As FamilySymbol = obj1
                                        Dim dtRow As System.Data.DataRow = oDataTable.NewRow
                                        ' The ID column is reached as Id because DataTable column
                                        ' lookup falls back to case-insensitive matching.
                                        dtRow.Item("Id") = oFamilySymbol.Id.IntegerValue
                                        dtRow.Item("Family") = oFamily.Name
                                        dtRow.Item("Type") = oFamilySymbol.Name
                                        dtRow.Item("ElementObject") = oFamilySymbol

                                        Dim prmTypeMark As Parameter = oFamilySymbol.Parameter(CType(-1001405, BuiltInParameter))
                                        If prmTypeMark IsNot Nothing Then
                                            'A Type Mark value can be any text value, such as A or T-1.
                                            If prmTypeMark.StorageType = StorageType.String Then
                                                dtRow.Item("TypeMark") = prmTypeMark.AsString
                                            End If
                                        End If

                                        ' FamilyAndType is filled from another string built-in
                                        ' parameter and stays DBNull when that parameter is absent
                                        ' or not a string.
                                        Dim prmDescription As Parameter = oFamilySymbol.Parameter(CType(-1002003, BuiltInParameter))
                                        If prmDescription IsNot Nothing Then
                                            If prmDescription.StorageType = StorageType.String Then
                                                dtRow.Item("FamilyAndType") = prmDescription.AsString
                                            End If
                                        End If

                                        oDataTable.Rows.Add(dtRow)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        Next

        oDataTable.DefaultView.Sort = "Family, Type"
        Return oDataTable
    End Function

    ''' <summary>
    ''' Collects ElementInfo entries for elements of the given class from each document in
    ''' DocumentUtils.GetAllDocuments, passing no data filters, so only the zero-area room rule
    ''' applies.
    ''' </summary>
    Public Shared Function GetElements(ByVal revitApplication As UIApplication, ByVal typeToSearch As Type) As HashSet(Of ElementInfo)
        Dim oResult As New HashSet(Of ElementInfo)
        Dim allDocuments As List(Of Document) = DocumentUtils.GetAllDocuments(revitApplication.ActiveUIDocument.Document)

        For Each doc As Document In allDocuments
            Dim filter As New ElementClassFilter(typeToSearch)
            Dim collector As New FilteredElementCollector(doc)
            Dim result As List(Of Element) = collector.WherePasses(filter).ToElements
            GetElements(doc, result, Nothing, oResult, False, Nothing)
        Next

        Return oResult
    End Function

    ''' <summary>
    ''' Wraps each element in an ElementInfo. Elements whose room has an area of zero or less are
    ''' skipped, while elements without a room are kept. When filters are given, an element must
    ''' also match them. An exception for one element drops only that element.
    ''' </summary>
    Private Shared Sub GetElements(ByVal document As Document,
                       ByVal elements As IEnumerable(Of Element),
                       ByVal dataFilters As List(Of ElementFilterInfo),
                       ByRef result As HashSet(Of ElementInfo),
                       ByVal modelOnly As Boolean,
                       ByVal linkedDocuments As List(Of Document))

        For Each element As Element In elements
            Try
                Dim elementInfo As New ElementInfo(element, True, linkedDocuments, Nothing)
                Dim room As Room = elementInfo.Room

                'do not collect rooms with zero area
                If (room Is Nothing) OrElse (room IsNot Nothing AndAlso room.Area > 0) Then
                    If dataFilters Is Nothing OrElse dataFilters.Count = 0 OrElse ElementFilter.MatchElement(elementInfo, dataFilters) Then
                        result.Add(elementInfo)
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the distinct levels of the elements that match filter, or of all elements when
    ''' filter is Nothing. A level comes from LevelObject when set, else from LevelUtils.Level;
    ''' elements with neither are left out. ToList fixes the result, so later changes to elementSet
    ''' do not alter it.
    ''' </summary>
    Public Shared Function GetLevels(ByVal filter As ElementFilterInfo, ByVal elementSet As IEnumerable(Of ElementInfo)) As IEnumerable(Of Level)

        Dim levels As IEnumerable(Of Level) =
            (From el In elementSet
             Where (filter Is Nothing OrElse ElementFilter.MatchElement(el, filter)) AndAlso If(el.LevelObject, LevelUtils.Level(el.Element)) IsNot Nothing
             Select If(el.LevelObject, LevelUtils.Level(el.Element))
            ).Distinct(ElementComparer(Of Level).Instance)
        Return levels.ToList
    End Function

    ''' <summary>
    ''' Lists the UniqueId of each element whose owner view is objView, that is, each view-specific
    ''' element of that view.
    ''' </summary>
    Public Shared Function GetViewEelments(ByVal objView As Autodesk.Revit.DB.View) As System.Data.DataTable
        Dim elTable As New System.Data.DataTable
        elTable.Columns.Add("UniqueId")
        Dim pColl As New FilteredElementCollector(objView.Document)
        Dim elfilter As ElementOwnerViewFilter = New ElementOwnerViewFilter(objView.Id)
        For Each el As Element In pColl.WherePasses(elfilter)
            elTable.Rows.Add(el.UniqueId)
        Next
        Return elTable
    End Function

    ''' <summary>
    ''' Collects ElementInfoCS entries for all non-type elements of the chosen categories in each
    ''' document, or of every category when none is chosen. A category that fails to resolve or
    ''' filter in one document is skipped there and still searched in the others.
    ''' </summary>
    Public Shared Function GetElements(oApplication As UIApplication, categories As PelreLiaSerialization.zaltezaChoosedCategories) As HashSet(Of ElementInfoCS)
        Dim result As New HashSet(Of ElementInfoCS)

        Dim allDocuments As List(Of Document) = DocumentUtils.GetAllDocuments(oApplication.ActiveUIDocument.Document)

        ' The same document list serves as the linked-document list passed to every ElementInfoCS.
        Dim linkedDocuments As List(Of Document) = DocumentUtils.GetAllDocuments(oApplication.ActiveUIDocument.Document)

        Dim hostedParameter As Parameter = Nothing

        For Each doc As Document In allDocuments
            If categories.Categories.Count > 0 Then
                For Each chosenCategory As PelreLiaSerialization.zaltezaChoosedCategory In categories.Categories
                    Try
                        Dim category As Category = CategoryUtils.GetCategory(doc, chosenCategory.Id)
                        Dim filter As New ElementCategoryFilter(category.Id)
                        Dim collector1 As New FilteredElementCollector(doc)
                        Dim list As List(Of Element) = collector1.WherePasses(filter).WhereElementIsNotElementType.ToList()

                        GetElements(doc, list, result, linkedDocuments)

                    Catch ex As Exception

                    End Try
                Next
            Else
                Dim collector As New FilteredElementCollector(doc)
                Dim collector1 As FilteredElementCollector = collector.WhereElementIsNotElementType
                GetElements(doc, collector1, result, linkedDocuments)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' An element whose ElementInfoCS construction throws is left out silently; the others are
    ''' still added.
    ''' </summary>
    Private Shared Sub GetElements(document As Document, elements As IEnumerable(Of Element), ByRef result As HashSet(Of ElementInfoCS), linkedDocuments As List(Of Document))
        For Each element As Element In elements
            Try
                Dim elementInfo As New TelveTor.ElementExtentions.ElementInfoCS(element, linkedDocuments, True, Nothing)

                result.Add(elementInfo)
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Builds the calculation tables (Rooms, Walls, HostedObjects, Doors, Windows, GenericModels,
    ''' RoomCeilings) and the display table RoomCurves for the selected spatial elements. Each
    ''' boundary segment gets a zaltezaId counting from 1, shared by its Walls row and its
    ''' RoomCurves row. Display values are rounded to 3 decimals in display units, while calculation
    ''' values stay in internal units. The DataSets must not already hold tables with these names,
    ''' or Tables.Add throws.
    ''' </summary>
    Public Shared Function GetRoomsWalls1(ByVal uiApp As Autodesk.Revit.UI.UIApplication, ByRef dsDisplyData As DataSet,
                           ByRef dsCalculation As DataSet,
                           ByRef dtSelection As DataTable,
                           ByVal oWallCalculationMetod As WallCalculationMetod,
                            Optional ByVal linkedDocument As Document = Nothing) As Boolean

        Dim zaltezaId As Integer = 1
        Dim dtRooms, dtWalls, dtDoors, dtWindows, dtGenericModels, dtHostedObjects, dtRoomCeilings As System.Data.DataTable
        Dim unitType As DisplayUnitType
        Dim prmArea As Parameter = Nothing

        dtRooms = New DataTable("Rooms")

        dtWalls = RoomWalls.GetWallsDTStructure()
        dtDoors = RoomWalls.GetDoorsDTStructure()
        ' Windows and GenericModels take the Doors schema through Clone, which copies structure
        ' only, and are then renamed so each can be added to the same DataSet.
        dtWindows = dtDoors.Clone
        dtWindows.TableName = "Windows"
        dtGenericModels = dtDoors.Clone
        dtGenericModels.TableName = "GenericModels"
        dtHostedObjects = RoomWalls.GetHostedObjectsDTStructure()
        dtRoomCeilings = RoomWalls.GetRoomCeilingsDTStructure()

        dsCalculation.Tables.Add(dtRooms)
        dsCalculation.Tables.Add(dtWalls)
        dsCalculation.Tables.Add(dtHostedObjects)
        dsCalculation.Tables.Add(dtDoors)
        dsCalculation.Tables.Add(dtWindows)
        dsCalculation.Tables.Add(dtGenericModels)
        dsCalculation.Tables.Add(dtRoomCeilings)

        Dim dtRoomCurves As System.Data.DataTable = New System.Data.DataTable("RoomCurves")
        dtRoomCurves.Columns.Add("zaltezaId", GetType(Integer))
        dtRoomCurves.Columns.Add("RoomId", GetType(Integer))

        dtRoomCurves.Columns.Add("RoomNumber")
        dtRoomCurves.Columns.Add("RoomUnboundedHeight", GetType(Double))

        dtRoomCurves.Columns.Add("CurveType", GetType(String))
        dtRoomCurves.Columns.Add("ApproximateLength", GetType(Double))
        dtRoomCurves.Columns.Add("Length", GetType(Double))
        dtRoomCurves.Columns.Add("ElementType", GetType(String))

        dtRoomCurves.Columns.Add("WallId", GetType(Integer))
        dtRoomCurves.Columns.Add("WallTypeName", GetType(String))
        dtRoomCurves.Columns.Add("AreaBrutto", GetType(Double))
        dtRoomCurves.Columns.Add("AreaNetto", GetType(Double))

        dsDisplyData.Tables.Add(dtRoomCurves)

        ' With linkedDocument set, the three category tables and the ceilings are read from that
        ' document; otherwise from the active one.
        If linkedDocument Is Nothing Then
            RoomWalls.GetFamilyInstances(uiApp, CType(-2000023, BuiltInCategory), dtDoors, Nothing)
            RoomWalls.GetFamilyInstances(uiApp, CType(-2000014, BuiltInCategory), dtWindows, Nothing)
            RoomWalls.GetFamilyInstances(uiApp, CType(-2000151, BuiltInCategory), dtGenericModels, Nothing)

            RoomWalls.GetRoomCeilings(uiApp, dtRoomCeilings, Nothing)
        Else
            RoomWalls.GetFamilyInstances(uiApp, CType(-2000023, BuiltInCategory), dtDoors, linkedDocument)
            RoomWalls.GetFamilyInstances(uiApp, CType(-2000014, BuiltInCategory), dtWindows, linkedDocument)
            RoomWalls.GetFamilyInstances(uiApp, CType(-2000151, BuiltInCategory), dtGenericModels, linkedDocument)

            RoomWalls.GetRoomCeilings(uiApp, dtRoomCeilings, linkedDocument)
        End If

        For Each drSelection As System.Data.DataRow In dtSelection.Rows
            Dim oElement As SpatialElement = drSelection.Item("ElementObject")
            Dim boundarySegmentArrayArray As BoundarySegmentArrayArray = RoomWalls.GetBoundarySegmentArrayArray(oElement)

            For Each oBoundarySegments As Object In boundarySegmentArrayArray
                If TypeOf oBoundarySegments Is BoundarySegmentArray = False Then
                    Continue For
                End If

                ' The display unit is read from the first room that has this parameter and then
                ' reused; while the parameter is missing, the fallback unit is used and the lookup
                ' is retried for the next array.
                If prmArea Is Nothing Then
                    prmArea = oElement.Parameter(CType(-1006920, BuiltInParameter))
                    If prmArea Is Nothing Then
                        unitType = CType(2, DisplayUnitType)
                    Else
                        unitType = prmArea.DisplayUnitType
                    End If
                End If

                Dim bss As BoundarySegmentArray = oBoundarySegments

                For Each oBoundary As Object In bss
                    Dim bs As BoundarySegment = oBoundary

                    If TypeOf (bs.Element) Is Element Then
                        ' Model lines are left out completely and get no zaltezaId.
                        If TypeOf (bs.Element) Is ModelLine Then
                            Continue For
                        End If

                        Dim drLine As DataRow = dtRoomCurves.NewRow
                        Dim drWall As DataRow = dtWalls.NewRow
                        ' ElementType holds the element's type name as given by ToString.
                        drLine("ElementType") = bs.Element.ToString
                        Dim e1 As Element = bs.Element
                        drLine("WallId") = e1.Id.IntegerValue
                        drWall("WallId") = e1.Id.IntegerValue
                        drWall("WallElement") = e1
                        ' drLine and drWall share zaltezaId, which links the display row to its
                        ' calculation row.
                        drLine("zaltezaId") = zaltezaId
                        drWall("zaltezaId") = zaltezaId

                        If TypeOf (e1) Is Wall Then
                            Dim oWM As Wall =
                                 bs.Element
                            ' The wall height is stored only when that parameter exists as a
                            ' Double.
                            Dim pHeight As Parameter = e1.Parameter(CType(-1001105, BuiltInParameter))
                            If Not pHeight Is Nothing AndAlso pHeight.StorageType = StorageType.Double Then drWall("WallHeight") = pHeight.AsDouble

                            If Not (oWM.WallType Is Nothing) Then
                                drWall("WallTypeId") = oWM.WallType.Id.IntegerValue
                                drWall("WallTypeElement") = oWM.WallType
                                drLine("WallTypeName") = oWM.WallType.Name
                                drWall("WallTypeName") = oWM.WallType.Name
                            End If
                        End If

                        If TypeOf bs Is BoundarySegment Then
                            drLine("RoomId") = CType(oElement, SpatialElement).Id.IntegerValue
                            drWall("RoomId") = CType(oElement, SpatialElement).Id.IntegerValue
                            drWall("RoomElement") = oElement
                            drLine("RoomNumber") = CType(oElement, SpatialElement).Number
                            If Not bs.Curve Is Nothing Then
                                ' CurveType keeps the curve's type name; AddPlintus compares it
                                ' with the Line type name to pick the straight rows.
                                drLine("CurveType") = bs.Curve.ToString
                                drWall("CurveType") = bs.Curve.ToString

                                If TypeOf bs.Curve Is Line Then
                                    Dim line As Line = bs.Curve
                                    drLine("ApproximateLength") =
                                        Math.Round(MyUnit.CovertFromAPI(unitType, line.ApproximateLength), 3)
                                    drLine("Length") = Math.Round(MyUnit.CovertFromAPI(unitType, line.Length), 3)
                                    drLine("RoomUnboundedHeight") = Math.Round(MyUnit.CovertFromAPI(unitType, SpatialElementUtils.GetUnboundedHeight(oElement)), 3)

                                    drWall("Length") = line.Length
                                    drWall("RoomUnboundedHeight") = SpatialElementUtils.GetUnboundedHeight(oElement)

                                    If TypeOf e1 Is Wall Then
                                        Dim oWM As Wall =
                        bs.Element

                                        ' Each call receives zaltezaId, so whatever it records can
                                        ' be matched to this boundary row when HostedObjects is
                                        ' filtered by zaltezaId.
                                        RoomWalls.SetDistance2HostedObject(uiApp, dtHostedObjects, dtDoors, line, oWM,
                                                                           oElement, zaltezaId, Nothing)
                                        RoomWalls.SetDistance2HostedObject(uiApp, dtHostedObjects, dtWindows, line,
                                                                           oWM, oElement, zaltezaId, Nothing)
                                        RoomWalls.SetDistance2HostedObject(uiApp, dtHostedObjects,
                                                                           dtGenericModels, line, oWM, oElement,
                                                                           zaltezaId, Nothing)
                                    End If

                                    ' Endpoint columns are written only for straight segments; arc
                                    ' rows lack them, and AddPlintus skips those rows by
                                    ' CurveType.
                                    drWall("LineStartX") = line.GetEndPoint(0).X
                                    drWall("LineStartY") = line.GetEndPoint(0).Y
                                    drWall("LineStartZ") = line.GetEndPoint(0).Z
                                    drWall("LineEndX") = line.GetEndPoint(1).X
                                    drWall("LineEndY") = line.GetEndPoint(1).Y
                                    drWall("LineEndZ") = line.GetEndPoint(1).Z

                                ElseIf TypeOf bs.Curve Is Arc Then
                                    ' For arcs the lengths and hosted-object distances are
                                    ' recorded, but no endpoints.
                                    Dim line As Arc = bs.Curve
                                    drLine("ApproximateLength") =
                                        Math.Round(MyUnit.CovertFromAPI(unitType, line.ApproximateLength), 3)
                                    drLine("Length") = Math.Round(MyUnit.CovertFromAPI(unitType, line.Length), 3)
                                    drLine("RoomUnboundedHeight") = Math.Round(MyUnit.CovertFromAPI(unitType, SpatialElementUtils.GetUnboundedHeight(oElement)), 3)

                                    drWall("Length") = line.Length
                                    drWall("RoomUnboundedHeight") = SpatialElementUtils.GetUnboundedHeight(oElement)

                                    If TypeOf e1 Is Wall Then
                                        Dim oWM As Wall =
                           bs.Element

                                        RoomWalls.SetDistance2HostedObject(uiApp, dtHostedObjects, dtDoors, line, oWM,
                                                                           CType(oElement, Room), zaltezaId, Nothing)
                                        RoomWalls.SetDistance2HostedObject(uiApp, dtHostedObjects, dtWindows, line,
                                                                           oWM, CType(oElement, Room), zaltezaId, Nothing)
                                        RoomWalls.SetDistance2HostedObject(uiApp, dtHostedObjects,
                                                                           dtGenericModels, line, oWM, CType(oElement, Room),
                                                                           zaltezaId, Nothing)
                                    End If

                                End If

                            End If
                        End If
                        ' Both rows are added even when the segment has no curve, so every
                        ' boundary element keeps a numbered pair.
                        dtRoomCurves.Rows.Add(drLine)
                        dtWalls.Rows.Add(drWall)
                        ' zaltezaId grows only when rows are added, so skipped model lines consume
                        ' no number.
                        zaltezaId = zaltezaId + 1
                    ElseIf Not bs.Curve Is Nothing AndAlso TypeOf bs.Curve Is Line Then
                        ' A straight segment without an element gets a Walls row with geometry
                        ' only; its WallId stays DBNull, which AddPlintus skips and which also
                        ' ends a merge run.
                        Dim line As Line = bs.Curve
                        Dim drWall As DataRow = dtWalls.NewRow
                        drWall("CurveType") = bs.Curve.ToString
                        drWall("LineStartX") = line.GetEndPoint(0).X
                        drWall("LineStartY") = line.GetEndPoint(0).Y
                        drWall("LineStartZ") = line.GetEndPoint(0).Z
                        drWall("LineEndX") = line.GetEndPoint(1).X
                        drWall("LineEndY") = line.GetEndPoint(1).Y
                        drWall("LineEndZ") = line.GetEndPoint(1).Z
                        drWall("zaltezaId") = zaltezaId
                        zaltezaId = zaltezaId + 1
                        dtWalls.Rows.Add(drWall)

                    End If
                Next
            Next

        Next

        ' Resets filters on the tables' default views so later readers see every row.
        dtDoors.DefaultView.RowFilter = ""
        RoomWalls.SetWallData(uiApp, dtWalls, dtRoomCurves)

        dtHostedObjects.DefaultView.RowFilter = ""

        ' Every path that completes returns True; failures surface as exceptions rather than a
        ' False result.
        Return True
    End Function

End Class
