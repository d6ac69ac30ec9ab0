' Places family instances beside a wall inside a given room, either as line-based elements along a
' segment or hosted on the ceiling above a point. Each insertion projects its input points onto a
' boundary line and shifts them by an offset along the wall's orientation. If the shifted point
' does not fall in the target room (compared by UniqueId), it tries the opposite side instead.
' Creation runs inside a SubTransaction, so the caller must already have an open Transaction. Most
' paths then regenerate, set the elevation and hand the SubTransaction to CheckIfInBoundery, which
' commits or rolls back depending on whether the instance's bounding box stays within the line.
' NeedFlip reports which side of a placed instance lies in a room.
Imports System.IO
Imports System.Windows.Forms


Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection


Imports TelveTor.ElementUtils
Imports TelveTor.DebugUtilities
Imports TelveTor.Geometry
Imports TelveTor.MepUtils
Imports TelveTor.ElementExtentions
Imports TelveTor.Utilities

Imports ZenneNia.UnitUtilities


Imports ZenneNia.Extentions.InsertElements


Partial Public Class ElementInserRules
    Inherits Extentions.InsertElements.InsertElements.ElementInserRules

    ''' <summary>
    ''' Creates a line-based instance between startPoint and endPoint, moved off the boundary line
    ''' into the room. oFamilyInstance is the output; on any early exit it keeps whatever value the
    ''' caller passed in.
    ''' </summary>
    Private Sub InsetElementLine(ByVal uiApp As UIApplication, _
                                    ByVal oFamilySymbol As FamilySymbol, _
                                    ByVal startPoint As XYZ, _
                                    ByVal endPoint As XYZ, _
                                    ByVal relatedFamilyInstance As FamilyInstance, _
                                    ByVal wall As Wall, _
                                    ByVal room As SpatialElement, _
                                    ByVal line As Line, _
                                    ByVal offset As Double, _
                                    ByVal elevation As Double, _
                                    ByRef oFamilyInstance As FamilyInstance)

        ' Projection can yield Nothing, for example when a point cannot be projected onto the
        ' bounded line; the method then creates nothing.
        Dim startPointLineBoundery = ProjectionUtils.GetPointProjected(line, startPoint)
        Dim endPointLineBoundery = ProjectionUtils.GetPointProjected(line, endPoint)

        If startPointLineBoundery Is Nothing _
        Or endPointLineBoundery Is Nothing Then Exit Sub

        Dim relatedRoom As SpatialElement = Nothing

        Dim newStartPoint As XYZ
        Dim newEndPoint As XYZ


        ' The wall's orientation side is tried first. Example: orientation (0,1,0) and offset 0.5
        ' move a projected start (10,0,0) to (10,0.5,0).
        Dim mainVector = wall.Orientation.Normalize
        newStartPoint = startPointLineBoundery + (mainVector * offset)
        newEndPoint = endPointLineBoundery + (mainVector * offset)
        ' Despite the variable name this is a Phase, so the room lookup uses the phase of the
        ' related instance.
        Dim relatedLevelOfFamilyInstance As Autodesk.Revit.DB.Phase = PhaseUtils.GetPhase(relatedFamilyInstance)

        ' Only the shifted start point is tested against the room; the end point is assumed to lie
        ' on the same side.
        Dim newroom As SpatialElement = _
            SpatialElementUtils.GetSpatialElementAtPoint _
            (uiApp.ActiveUIDocument.Document, relatedLevelOfFamilyInstance, newStartPoint, False)
        If Not newroom Is Nothing AndAlso newroom.UniqueId = room.UniqueId Then
            relatedRoom = newroom

        Else
            ' This is the reversed side, used when the first side is outside the room or in
            ' another one. If this side also fails, relatedRoom stays Nothing and nothing is
            ' inserted.
            mainVector = wall.Orientation.Normalize * -1

            newStartPoint = startPointLineBoundery + (mainVector * offset)
            newEndPoint = endPointLineBoundery + (mainVector * offset)
            newroom = _
                SpatialElementUtils.GetSpatialElementAtPoint _
                (uiApp.ActiveUIDocument.Document, relatedLevelOfFamilyInstance, newStartPoint, False)
            If Not newroom Is Nothing AndAlso newroom.UniqueId = room.UniqueId Then _
                relatedRoom = newroom

        End If

        If relatedRoom Is Nothing Then Exit Sub

        ' If the SubTransaction does not start, no instance is created and oFamilyInstance is left
        ' untouched.
        Dim trans As New SubTransaction(uiApp.ActiveUIDocument.Document)
        If trans.Start = TransactionStatus.Started Then

            Dim insertLine As Line = _
                LineUtils.NewLineBound(newStartPoint, newEndPoint)

            ' The line-based instance is placed on the matched room's level, along the offset
            ' segment.
            oFamilyInstance = _
                uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance _
                                            (insertLine, oFamilySymbol, relatedRoom.Level, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)

            ' Regeneration errors are swallowed so the elevation is still written and the boundary
            ' check still ends the SubTransaction.
            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try

            ' The elevation is applied after creation, which is why a second regeneration follows
            ' before the bounding box is measured.
            ParameterUtils.SetParameterValue(oFamilyInstance, BuiltInParameter.INSTANCE_ELEVATION_PARAM, elevation)

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try

            ' CheckIfInBoundery takes over the open SubTransaction and either commits it or rolls
            ' it back. On rollback it also clears oFamilyInstance.
            CheckIfInBoundery(uiApp, trans, oFamilyInstance, line)

        End If
    End Sub

    ''' <summary>
    ''' This overload works like the previous one, but the side is chosen by testing the projected
    ''' insertionPoint rather than the start point. The room lookup uses the room's own document,
    ''' and the level comes from LevelUtils.Level. newInsertionPoint only drives the room test; the
    ''' created line still runs from the shifted start point to the shifted end point.
    ''' </summary>
    Private Sub InsetElementLine(ByVal uiApp As UIApplication, _
                                 ByVal oFamilySymbol As FamilySymbol, _
                                 ByVal insertionPoint As XYZ, _
                                 ByVal startPoint As XYZ, _
                                 ByVal endPoint As XYZ, _
                                 ByVal relatedFamilyInstance As FamilyInstance, _
                                 ByVal wall As Wall, _
                                 ByVal room As SpatialElement, _
                                 ByVal lineBoundery As Line, _
                                 ByVal offset As Double, _
                                 ByVal elevation As Double, _
                                 ByRef oFamilyInstance As FamilyInstance)

        Dim insertionPointOnLineBoundery = ProjectionUtils.GetPointProjected(lineBoundery, insertionPoint)
        Dim startPointLineBoundery = ProjectionUtils.GetPointProjected(lineBoundery, startPoint)
        Dim endPointLineBoundery = ProjectionUtils.GetPointProjected(lineBoundery, endPoint)

        ' All three projections must succeed; a failure of any one stops the insertion.
        If insertionPointOnLineBoundery Is Nothing _
        Or startPointLineBoundery Is Nothing _
        Or endPointLineBoundery Is Nothing Then Exit Sub

        Dim relatedRoom As SpatialElement = Nothing

        Dim newInsertionPoint As XYZ
        Dim newStartPoint As XYZ
        Dim newEndPoint As XYZ

        Dim mainVector = wall.Orientation.Normalize
        newInsertionPoint = insertionPointOnLineBoundery + (mainVector * offset)
        newStartPoint = startPointLineBoundery + (mainVector * offset)
        newEndPoint = endPointLineBoundery + (mainVector * offset)
        Dim relatedLevelOfFamilyInstance As Autodesk.Revit.DB.Phase = PhaseUtils.GetPhase(relatedFamilyInstance)

        Dim newroom As SpatialElement = _
            SpatialElementUtils.GetSpatialElementAtPoint _
            (room.Document, relatedLevelOfFamilyInstance, newInsertionPoint, False)
        If Not newroom Is Nothing AndAlso newroom.UniqueId = room.UniqueId Then
            relatedRoom = newroom

        Else
            mainVector = wall.Orientation.Normalize * -1
            newInsertionPoint = insertionPointOnLineBoundery + (mainVector * offset)
            newStartPoint = startPointLineBoundery + (mainVector * offset)
            newEndPoint = endPointLineBoundery + (mainVector * offset)
            newroom = _
                SpatialElementUtils.GetSpatialElementAtPoint _
                (room.Document, relatedLevelOfFamilyInstance, newInsertionPoint, False)
            If Not newroom Is Nothing AndAlso newroom.UniqueId = room.UniqueId Then _
                relatedRoom = newroom

        End If

        If relatedRoom Is Nothing Then Exit Sub

        ' The segment is built before the SubTransaction starts, so the transaction covers only
        ' the creation, the elevation change and the check.
        Dim insertLine As Line
        insertLine = LineUtils.NewLineBound(newStartPoint, newEndPoint)

        Dim trans As New SubTransaction(uiApp.ActiveUIDocument.Document)
        If trans.Start = TransactionStatus.Started Then

            oFamilyInstance = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance _
                (insertLine, oFamilySymbol, LevelUtils.Level(relatedRoom), Autodesk.Revit.DB.Structure.StructuralType.NonStructural)

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try


            ParameterUtils.SetParameterValue(oFamilyInstance, BuiltInParameter.INSTANCE_ELEVATION_PARAM, elevation)

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try

            ' The bounding-box check is done against the same boundary line that the points were
            ' projected onto.
            CheckIfInBoundery(uiApp, trans, oFamilyInstance, lineBoundery)

        End If

    End Sub

    ''' <summary>
    ''' Places an instance hosted on the ceiling found above a point that has been offset from the
    ''' wall into the room. The side is chosen the same way as in the line overloads, and the result
    ''' then goes through the same elevation and boundary steps.
    ''' </summary>
    Private Sub InsetElementCeiling(ByVal uiApp As UIApplication, _
                                    ByVal oFamilySymbol As FamilySymbol, _
                                    ByVal insertionPoint As XYZ, _
                                    ByVal relatedFamilyInstance As FamilyInstance, _
                                    ByVal wall As Wall, _
                                    ByVal room As SpatialElement, _
                                    ByVal line As Line, _
                                    ByVal offset As Double, _
                                    ByVal elevation As Double, _
                                    ByRef oFamilyInstance As FamilyInstance)

        Dim pointOnLine = ProjectionUtils.GetPointProjected(line, insertionPoint)
        If pointOnLine Is Nothing Then Exit Sub

        Dim roomOver As SpatialElement = Nothing

        Dim newInsertPoint As XYZ
        Dim mainVector = wall.Orientation.Normalize
        newInsertPoint = pointOnLine + (mainVector * offset)
        Dim relatedLevelOfFamilyInstance As Autodesk.Revit.DB.Phase = PhaseUtils.GetPhase(relatedFamilyInstance)

        Dim newroom = SpatialElementUtils.GetSpatialElementAtPoint(uiApp.ActiveUIDocument.Document, relatedLevelOfFamilyInstance, newInsertPoint, False)
        If Not newroom Is Nothing AndAlso newroom.UniqueId = room.UniqueId Then
            roomOver = newroom

        Else
            mainVector = wall.Orientation.Normalize * -1
            newInsertPoint = pointOnLine + (mainVector * offset)
            newroom = SpatialElementUtils.GetSpatialElementAtPoint(uiApp.ActiveUIDocument.Document, relatedLevelOfFamilyInstance, newInsertPoint, False)
            If Not newroom Is Nothing AndAlso newroom.UniqueId = room.UniqueId Then _
                roomOver = newroom
        End If

        If roomOver Is Nothing Then Exit Sub
        ' The room must have a location point, which is later passed to the face lookup; rooms
        ' without one are skipped.
        Dim locationPoint As XYZ = LocationUtils.GetLocationPointPoint(roomOver)
        If locationPoint Is Nothing Then Exit Sub

        ' The search volume is a vertical segment from the offset point up to the room's unbounded
        ' height plus 2.0. For example, Z = 0 and a height of 9 give a top at Z = 11, in Revit's
        ' internal length units.
        Dim minPoint As XYZ = New XYZ(newInsertPoint.X, newInsertPoint.Y, newInsertPoint.Z)
        Dim rHeight = SpatialElementUtils.GetUnboundedHeight(roomOver)
        Dim maxPoint As XYZ = New XYZ(newInsertPoint.X, newInsertPoint.Y, newInsertPoint.Z + rHeight + 2.0)

        Dim bbox As Outline = New Outline(minPoint, maxPoint)
        Dim pf As BoundingBoxIntersectsFilter = New BoundingBoxIntersectsFilter(bbox)
        Dim collector As FilteredElementCollector = New FilteredElementCollector(room.Document)

        Dim foundEls As List(Of Element) = collector.WherePasses(pf).ToElements()

        Dim ceilingAndFloors As New List(Of CeilingAndFloor)
        ' The Try wraps the whole loop, so an exception on one element (for example one with no
        ' category) ends collection and keeps only the ceilings already added.
        Try
            For Each el As Element In foundEls
                If TypeOf el Is CeilingAndFloor _
                    AndAlso el.Category.Id.IntegerValue = BuiltInCategory.OST_Ceilings Then _
                    ceilingAndFloors.Add(el)
            Next
        Catch ex As Exception

        End Try
        Dim oCeilingAndFloor As CeilingAndFloor = Nothing

        ' Exactly one ceiling in the box is accepted directly. Otherwise each ceiling is tested
        ' against the vertical line, and one is chosen only when exactly one of them intersects
        ' it. With none found, or several hit, nothing is placed.
        If ceilingAndFloors.Count = 1 Then
            oCeilingAndFloor = ceilingAndFloors(0)
        Else
            Try
                Dim cLine As Line = LineUtils.NewLineBound(minPoint, maxPoint)
                Dim calculateIntersect = From item In ceilingAndFloors _
                                        Let ips = IntersectionUtils.FindIntersectionsLineBoundsCurves _
                                        (cLine, item) _
                                    Where ips.Count > 0
                                    Select item, ips
                If calculateIntersect.Count = 1 Then _
                    oCeilingAndFloor = calculateIntersect.FirstOrDefault.item
            Catch ex As Exception

            End Try
        End If

        If oCeilingAndFloor Is Nothing Then Exit Sub


        Dim relatedFace As Face = FaceUtils.GetFaceNearest2Point _
            (oCeilingAndFloor, newInsertPoint, locationPoint, New XYZ(0, 0, 1))
        Dim trans As New SubTransaction(uiApp.ActiveUIDocument.Document)
        If trans.Start = TransactionStatus.Started Then

            ' The instance is hosted on the chosen ceiling at the offset point, on the ceiling's
            ' level rather than the room's.
            oFamilyInstance = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance _
                    (newInsertPoint, oFamilySymbol, oCeilingAndFloor, LevelUtils.Level(oCeilingAndFloor), Autodesk.Revit.DB.Structure.StructuralType.NonStructural)

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try


            ParameterUtils.SetParameterValue(oFamilyInstance, BuiltInParameter.INSTANCE_ELEVATION_PARAM, elevation)

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try

            ' The ceiling-hosted instance is still checked against the wall boundary line, not
            ' against the ceiling.
            CheckIfInBoundery(uiApp, trans, oFamilyInstance, line)
        End If
    End Sub

    ''' <summary>
    ''' Ceiling insertion without a wall or offset: the room is looked up directly at pointOnLine,
    ''' and the instance goes where the vertical line meets the ceiling geometry. Unlike the other
    ''' insert methods, this one commits or rolls back its own SubTransaction and sets no elevation.
    ''' </summary>
    Private Sub InsetElementCeiling(ByVal uiApp As UIApplication, _
                                    ByVal oFamilySymbol As FamilySymbol, _
                                    ByVal pointOnLine As XYZ, _
                                    ByRef oFamilyInstance As FamilyInstance)

        Dim roomOver As SpatialElement = Nothing
        Dim newInsertPoint As XYZ = pointOnLine

        ' Unlike the other lookups, this call passes no phase and adds an extra 2.0 argument.
        Dim newroom = SpatialElementUtils.GetSpatialElementAtPoint _
                (uiApp.ActiveUIDocument.Document, newInsertPoint, False, 2.0)
        roomOver = newroom

        If roomOver Is Nothing Then Exit Sub
        Dim locationPoint As XYZ = LocationUtils.GetLocationPointPoint(roomOver)
        If locationPoint Is Nothing Then Exit Sub

        Dim minPoint As XYZ = New XYZ(newInsertPoint.X, newInsertPoint.Y, newInsertPoint.Z)
        Dim rHeight = SpatialElementUtils.GetUnboundedHeight(roomOver)
        Dim maxPoint As XYZ = New XYZ(newInsertPoint.X, newInsertPoint.Y, newInsertPoint.Z + rHeight + 2.0)

        Dim bbox As Outline = New Outline(minPoint, maxPoint)
        Dim pf As BoundingBoxIntersectsFilter = New BoundingBoxIntersectsFilter(bbox)
        Dim collector As FilteredElementCollector = New FilteredElementCollector(roomOver.Document)

        Dim foundEls As List(Of Element) = collector.WherePasses(pf).ToElements()

        Dim ceilingAndFloors As New List(Of CeilingAndFloor)
        Try
            For Each el As Element In foundEls
                If TypeOf el Is CeilingAndFloor _
                    AndAlso el.Category.Id.IntegerValue = BuiltInCategory.OST_Ceilings Then _
                    ceilingAndFloors.Add(el)
            Next
        Catch ex As Exception

        End Try
        Dim oCeilingAndFloor As CeilingAndFloor = Nothing

        If ceilingAndFloors.Count = 1 Then
            oCeilingAndFloor = ceilingAndFloors(0)
        Else
            Try
                Dim cLine As Line = LineUtils.NewLineBound(minPoint, maxPoint)
                Dim calculateIntersect = From item In ceilingAndFloors _
                                        Let ips = IntersectionUtils.FindIntersectionsLineBoundsCurves _
                                        (cLine, item) _
                                    Where ips.Count > 0
                                    Select item, ips
                If calculateIntersect.Count = 1 Then _
                    oCeilingAndFloor = calculateIntersect.FirstOrDefault.item
            Catch ex As Exception

            End Try
        End If

        If oCeilingAndFloor Is Nothing Then Exit Sub
        ' Any exception from intersection, face selection or creation is caught below and rolls
        ' the SubTransaction back.
        Dim trans As New SubTransaction(uiApp.ActiveUIDocument.Document)
        Try
            If trans.Start = TransactionStatus.Started Then

                Dim insertLine As Line = LineUtils.NewLineBound(minPoint, maxPoint)
                Dim xFormT As Transform
                Dim oFaces As List(Of Face) = Nothing
                Dim allFaces As List(Of Face) = Nothing
                ' The intersection points and allFaces are passed on to GetSelectedFaceData, which
                ' picks one face and one point from them.
                Dim pts = IntersectionUtils.FindIntersectionsMethodEPP _
                              (insertLine, oCeilingAndFloor, allFaces, xFormT, Nothing)

                Dim selectedFace As Face = Nothing
                Dim selectedPoint As XYZ = Nothing

                GetSelectedFaceData(pts, False, ElementGeometryType.Ceiling, oFaces, allFaces, selectedFace, selectedPoint)
                ' Without both a face and a point there is nothing to host on, so the
                ' SubTransaction is rolled back before anything is created.
                If selectedFace Is Nothing Or selectedPoint Is Nothing Then
                    trans.RollBack()
                    Exit Sub
                End If

                Dim hostingBehavior As FamilyHostingBehavior = HostUtils.GetFamilyHostingBehavior(oFamilySymbol)
                ' Face-hosted families go through InsetElementFace with a zero placing vector.
                ' Every other hosting behaviour is created at the selected point with the ceiling
                ' as host and the ceiling's level.
                If hostingBehavior = FamilyHostingBehavior.Face Then

                    Dim placingPoint = New XYZ(0, 0, 0)
                    oFamilyInstance = InsetElementFace(uiApp, selectedPoint, placingPoint, selectedFace, oFamilySymbol)
                Else

                    oFamilyInstance = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance _
                            (selectedPoint, oFamilySymbol, oCeilingAndFloor, LevelUtils.Level(oCeilingAndFloor), Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                End If

                Try
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception

                End Try

                Try
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception

                End Try

            End If
            trans.Commit()
        Catch ex As Exception
            trans.RollBack()

        End Try
    End Sub

    ''' <summary>
    ''' Ends a SubTransaction that the caller opened. It commits only when both corners of the
    ''' instance's bounding box lie within the line's bound limits; otherwise it rolls back and sets
    ''' oFamilyInstance to Nothing. A Nothing transaction is left as it is.
    ''' </summary>
    Private Sub CheckIfInBoundery(ByVal uiApp As UIApplication, ByRef transaction As SubTransaction, _
                              ByRef oFamilyInstance As FamilyInstance, _
                              ByVal line As Line)

        If transaction Is Nothing Then Exit Sub

        ' A missing instance means creation gave nothing to keep, so the SubTransaction is rolled
        ' back.
        If oFamilyInstance Is Nothing Then
            transaction.RollBack()
            Exit Sub
        End If
        ' The bounding box is taken in model coordinates (no view). Without a box the placement
        ' cannot be checked, so it is discarded.
        Dim insertBox As BoundingBoxXYZ = oFamilyInstance.BoundingBox(Nothing)
        If insertBox Is Nothing Then
            transaction.RollBack()
            oFamilyInstance = Nothing
            Exit Sub
        End If
        ' Both the Min and the Max corner are tested; if either falls outside the limits, the
        ' whole insertion is undone.
        If Not PointUtils.IsPointInBoundLimits(uiApp.Application, insertBox.Min, line) _
        Or Not PointUtils.IsPointInBoundLimits(uiApp.Application, insertBox.Max, line) Then
            transaction.RollBack()
            oFamilyInstance = Nothing
            Exit Sub
        Else
            ' After the commit the document is regenerated so that later code sees the kept
            ' instance.
            transaction.Commit()
            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Returns False when the point at delta along vector from the instance's location lies in
    ''' spatialElement. Returns True only when that point is outside it but the mirrored point at
    ''' -delta is inside. Example: location (0,0,0), vector (0,1,0) and delta 1 test (0,1,0) first,
    ''' then (0,-1,0).
    ''' </summary>
    Private Shared Function NeedFlip(ByVal FamilyInstance As FamilyInstance, _
                              ByVal vector As XYZ, ByVal delta As Double, _
                              ByVal spatialElement As SpatialElement) As Boolean
        Try
            Dim placingPoint As XYZ

            ' The location is cast to LocationPoint; for an instance placed by a curve the cast
            ' throws, and the method ends with False.
            Dim oLocationPoint As LocationPoint = _
                FamilyInstance.Location
            placingPoint = oLocationPoint.Point
            Dim oDocument As Document = FamilyInstance.Document

            'which one to either side of mid point are inside and outside? 
            Dim ptIn As XYZ = placingPoint + (vector * delta)

            Dim relatedLevelOfFamilyInstance As Autodesk.Revit.DB.Phase = PhaseUtils.GetPhase(FamilyInstance)

            Dim newroom As SpatialElement = _
                SpatialElementUtils.GetSpatialElementAtPoint _
                (FamilyInstance.Document, relatedLevelOfFamilyInstance, ptIn, False)
            If Not newroom Is Nothing AndAlso newroom.UniqueId = spatialElement.UniqueId Then _
                Return False

            ' This is reached only when the forward point is not in the room, so a True result
            ' means the room lies on the reversed side.
            Dim ptOut As XYZ = placingPoint + (vector * delta * -1)
            newroom = _
                SpatialElementUtils.GetSpatialElementAtPoint _
                (FamilyInstance.Document, relatedLevelOfFamilyInstance, ptOut, False)
            If Not newroom Is Nothing AndAlso newroom.UniqueId = spatialElement.UniqueId Then _
                Return True

        Catch ex As Exception

        End Try

        ' Also reached when neither side is in the room or when any step threw.
        Return False
    End Function
End Class
