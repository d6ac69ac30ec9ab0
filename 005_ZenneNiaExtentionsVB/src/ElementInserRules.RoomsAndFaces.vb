' Places family instances next to source elements and finds where they belong, using rooms and
' spaces, host faces and points spaced along curves. The source elements come from the rows of
' _relatedElements1, where each row holds its element in the "ElementObject" column. Room probes
' test a point a given distance ahead of and behind an element's location along a vector.
' Insertion methods create the instance, regenerate the document and record each source/instance
' pair in an InsertedElementData. They can also rotate the instance and copy parameters onto it.
' Every creation call needs an open Revit transaction, which callers must provide.
Imports System.Collections.Generic
Imports System.Text
Imports System.Linq
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Tallenex.Mui
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.InsertElements
Imports ZenneNia.Extentions.InsertElements.ByCategory
Imports ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementExtentions.StorageClasses
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry
Imports TelveTor.MepUtils
Imports TelveTor.Utilities

REM Element Rules Class
Partial Public Class ElementInserRules
    Inherits Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

#Region "SpatialElement"

    ''' <summary>
    ''' Decides whether a family instance should be flipped so that its probe point falls inside a
    ''' room or space. It probes ahead along vector first; a hit there means no flip. Otherwise it
    ''' probes the mirrored point, and a hit there means flip. If neither side hits, or anything
    ''' throws (for example, when Location is not a LocationPoint), the result is False.
    ''' </summary>
    Private Shared Function NeedFlip4SpatialElement(
        ByVal FamilyInstance As FamilyInstance,
        ByVal vector As XYZ,
        ByVal delta As Double) As Boolean

        Try

            Dim locationP As LocationPoint =
                FamilyInstance.Location

            Dim oLocation = locationP.Point
            Dim oDocument = FamilyInstance.Document

            ' Probe point: the location shifted by delta along vector. With location (10,5,0),
            ' vector (1,0,0) and delta 0.5, the probe is at (10.5,5,0).
            Dim point As XYZ = oLocation + vector * delta

            Dim phase =
            PhaseUtils.GetPhase(FamilyInstance)

            Dim spatialElement =
                SpatialElementUtils.GetSpatialElementAtPoint(oDocument,
                                   phase,
                                           point,
                                           True)

            If spatialElement IsNot Nothing Then
                Return False
            End If

            ' Mirrored probe on the opposite side of the location, at the same distance.
            point = oLocation + vector * delta * (-1.0)

            spatialElement =
               SpatialElementUtils.GetSpatialElementAtPoint(oDocument,
                                   phase,
                                          point,
                                          True)

            If spatialElement IsNot Nothing Then
                Return True
            End If


        Catch ex As Exception

        End Try

        Return False
    End Function
#End Region

    ''' <summary>
    ''' Returns True only when the probe ahead along vector finds no spatial element and the
    ''' mirrored probe behind does find one. roomsFound collects every hit in probe order. The ByRef
    ''' spatialElement ends holding the result of the second probe, so it can be Nothing even when
    ''' roomsFound has an entry.
    ''' </summary>
    Private Function HaveSingleSpatialElementOnLocationPoint(ByVal element As Element,
                                             ByVal vector As XYZ,
                                             ByVal delta As Double,
                                   Optional ByRef spatialElement As SpatialElement = Nothing,
                                   Optional ByRef roomsFound As List(Of SpatialElement) = Nothing
                                            ) As Boolean
        Try

            ' roomsFound is reset before anything can throw, so callers always get a list, even an
            ' empty one, on the failure path.
            roomsFound = New List(Of SpatialElement)

            Dim HaveSpatialElement As Boolean = False

            ' DirectCast throws for any non-point location; the Catch below turns that into False.
            Dim locationP = DirectCast(element.Location, LocationPoint)
            Dim oLocation = locationP.Point
            Dim oDocument = element.Document

            Dim point As XYZ = oLocation + vector * delta

            Dim phase =
               PhaseUtils.GetPhase(element)

            spatialElement =
               SpatialElementUtils.GetSpatialElementAtPoint(oDocument,
                                   phase,
                                          point,
                                          True)
            If spatialElement IsNot Nothing Then
                HaveSpatialElement = True
                ' Each hit is queried a second time and that second result is stored, so
                ' roomsFound holds fresh lookups rather than the ByRef variable that the next
                ' probe overwrites.
                Dim room4Check =
                   SpatialElementUtils.GetSpatialElementAtPoint(oDocument,
                                   phase,
                                          point,
                                          True)

                roomsFound.Add(room4Check)
            End If

            point = oLocation + vector * delta * (-1.0)

            spatialElement =
               SpatialElementUtils.GetSpatialElementAtPoint(oDocument,
                                   phase,
                                          point,
                                          True)


            If spatialElement IsNot Nothing Then
                Dim room4Check =
                  SpatialElementUtils.GetSpatialElementAtPoint(oDocument,
                                  phase,
                                         point,
                                         True)

                roomsFound.Add(room4Check)

                ' True only for the single-sided case; when both sides hit, the code drops through
                ' to the final False.
                If HaveSpatialElement = False Then
                    Return True
                End If
            End If

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Checks whether either probe point, ahead of or behind the element along vector, lands in the
    ''' same room or space that ElementInfoCS reports for the element. Rooms are matched by Number,
    ''' not by identity. Lookups run in that spatial element's own document, which may differ from
    ''' the element's. The ByRef spatialElement is left holding the last probe's result. Any
    ''' exception gives False.
    ''' </summary>
    Private Function HaveSpatialElementOnLocationPoint(ByVal element As Element,
                                 ByVal vector As XYZ,
                                 ByVal delta As Double,
                                 ByVal row As DataRow,
                           ByRef spatialElement As SpatialElement,
                  ByVal documentsInfo As List(Of DocumentInfo)) As Boolean


        Try

            Dim spaceElement4CheckName As String = ""


            Dim elementInfo As New ElementInfoCS(element,
                                              Nothing,
                                              True, documentsInfo)

            If elementInfo Is Nothing Then
                Return False
            End If
            Dim spaceElement4Check = ElementInfoCS.GetSpatialElement(elementInfo, False)
            If spaceElement4Check Is Nothing Then
                Return False
            End If

            ' The Number is the matching key for both probes; two different rooms that share a
            ' number would count as a match.
            spaceElement4CheckName = spaceElement4Check.Number


            Dim HaveSpatialElement As Boolean = False

            ' The location comes from DocumentInfo using documentsInfo rather than from
            ' element.Location, so it is expressed the way that helper resolves it for the
            ' documents involved.
            Dim oLocation = DocumentInfo.GetLocationPointPoint(element, documentsInfo)

            Dim oDocument = spaceElement4Check.Document

            Dim point As XYZ = oLocation + vector * delta

            Dim phase =
               PhaseUtils.GetPhase(element)

            spatialElement =
               SpatialElementUtils.GetSpatialElementAtPoint(oDocument,
                                   phase,
                                          point,
                                          False)

            ' The ahead probe is tested first; a match there returns immediately without probing
            ' behind.
            If spatialElement IsNot Nothing AndAlso
                spatialElement.Number = spaceElement4CheckName Then
                Return True
            End If

            point = oLocation + vector * delta * (-1.0)

            spatialElement =
               SpatialElementUtils.GetSpatialElementAtPoint(oDocument,
                                   phase,
                                          point,
                                          False)


            If spatialElement IsNot Nothing AndAlso
                spatialElement.Number = spaceElement4CheckName Then
                Return True
            End If


        Catch ex As Exception

        End Try

        Return False
    End Function


    ''' <summary>
    ''' Reads the element stored in a row's "ElementObject" column. It returns Nothing for DBNull,
    ''' for non-Element values and on any exception, such as a missing column. When includeLinked is
    ''' False, only elements whose document is the active UI document are returned.
    ''' </summary>
    Private Function GetElement(ByVal uiApp As UIApplication,
                                ByVal row As DataRow, Optional ByVal includeLinked As Boolean = False) As Element
        Try

            Dim elementObject = row.Item("ElementObject")

            If TypeOf (elementObject) Is [DBNull] Then
                Return Nothing
            End If

            If TypeOf (elementObject) Is Element Then

                Dim element4Check = DirectCast(elementObject, Element)

                If includeLinked Then

                    Return element4Check

                Else

                    Dim res = DocumentUtils.IsActiveUIDocument(_uiApp,
                     element4Check.Document)

                    If res = True Then

                        Return element4Check

                    Else

                        Return Nothing

                    End If
                End If

            End If


        Catch ex As Exception

            Return Nothing

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the rows of _relatedElements1 into a new list in table order, so callers can work on
    ''' the list without enumerating the table's row collection directly.
    ''' </summary>
    Private Function GetRows() As List(Of DataRow)
        Dim oRows As New List(Of DataRow)

        For i As Integer = 0 To _relatedElements1.Rows.Count - 1
            oRows.Add(_relatedElements1.Rows(i))
        Next

        Return oRows

    End Function

#Region "LocationPointRoom"
    ''' <summary>
    ''' Creates one instance of oFamilySymbol for a point-located element. The instance goes at the
    ''' element's XY, at the bottom project elevation computed by CalculateCoordinates. Face hosting
    ''' uses the overload that takes the element as host; every other host type uses the level-only
    ''' overload. The new instance is rotated to match the source when the source is a
    ''' FamilyInstance. The pair is then recorded and elevation is written to a parameter. It
    ''' returns Nothing when there is no point location or when anything throws.
    ''' </summary>
    Public Function InsetElementsRoomLocationPoint(ByVal uiApp As UIApplication,
                                            ByVal oElement As Element,
                                                   ByVal oFamilySymbol As FamilySymbol,
                                                   ByVal oElementSet As InsertedElementData,
                                                   ByVal oHostType As String,
                                                   ByVal elevation As Double) As FamilyInstance
        Try

            ' This is an implicit conversion: a curve location throws here and falls to the outer
            ' Catch, while a missing location leaves Nothing, which is handled just below.
            Dim locationP As LocationPoint =
                oElement.Location


            Dim oLocation As XYZ

            If locationP IsNot Nothing Then
                oLocation = locationP.Point
            Else
                Return Nothing
            End If

            Dim oFamilyInstance As FamilyInstance = Nothing
            Dim calculateCoordinates As New CalculateCoordinates(uiApp, False)

            Dim baseElevation = calculateCoordinates.CalculateProjectElevationBottom(oElement)

            'Create insert point for element.
            Dim insertPoint As New XYZ(oLocation.X, oLocation.Y, baseElevation)
            ' The level comes from the source element and is passed to both creation overloads.
            Dim oLevel As Level = LevelUtils.Level(oElement)

            ' oHostType is compared as the enum member's name, not its localized label, so callers
            ' must pass HostType.Face.ToString() exactly.
            If ByCategory.RulesConfiguration.HostType.Face.ToString() = oHostType Then

                oFamilyInstance =
                  uiApp.ActiveUIDocument.Document.Create.
                          NewFamilyInstance(insertPoint,
                                          oFamilySymbol,
                                          oElement,
                                        oLevel,
                                    StructuralType.NonStructural)
                ' Regenerating before setting parameters ensures the new hosted instance exists in
                ' the model; a failed regeneration is ignored and the code continues.
                Try
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception
                End Try

                ParameterUtils.SetParameterValue(oFamilyInstance,
                      CType(-1001371, BuiltInParameter),
                                    True)

                ParameterUtils.SetParameterValue(oFamilyInstance,
                    CType(-1001370, BuiltInParameter),
                                  True)


            Else

                oFamilyInstance =
                        uiApp.ActiveUIDocument.Document.Create.
                                    NewFamilyInstance(insertPoint,
                                                      oFamilySymbol,
                                              oLevel,
                                              StructuralType.NonStructural)
            End If

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception
            End Try

            If oFamilyInstance IsNot Nothing Then

                If TypeOf (oElement) Is FamilyInstance Then

                    ' Rotation angle 0 with False asks Rotate to align the new instance to the
                    ' source element's orientation as that helper defines it; it runs only for
                    ' FamilyInstance sources.
                    Rotate(uiApp, oElement, oFamilyInstance, 0, False)

                End If

                Try
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception
                End Try

                ' The source/instance pair is recorded before the elevation parameter is set, so a
                ' failure in the parameter call leaves the pair recorded anyway.
                oElementSet.AddItem(oElement, oFamilyInstance)

                ParameterUtils.SetParameterValue(oFamilyInstance,
                                           CType(-1001364, BuiltInParameter),
                                           elevation)
            End If

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception
            End Try

            Return oFamilyInstance
        Catch ex As Exception
        End Try

        Return Nothing

    End Function

#End Region

#Region "Face"
    ''' <summary>
    ''' Places an instance on a face with an explicit reference direction, wrapped in a
    ''' SubTransaction, which Revit only allows inside an open Transaction. On success the
    ''' subtransaction is committed. On any exception it is rolled back, so nothing partly created
    ''' remains, and Nothing is returned.
    ''' </summary>
    Private Function InsetElementFace(ByVal uiApp As UIApplication,
                            ByVal point As XYZ,
                            ByVal referenceDirection As XYZ,
                         ByVal face As Face,
                        ByVal familySymbol As FamilySymbol
                             ) As FamilyInstance

        Dim oSubTrans As New SubTransaction(uiApp.ActiveUIDocument.Document)

        Try
            oSubTrans.Start()

            Dim oElementOnFace As FamilyInstance =
                    uiApp.ActiveUIDocument.Document.Create.
                    NewFamilyInstance(face,
                     point,
               referenceDirection,
                       familySymbol)

            Try
                uiApp.ActiveUIDocument.Document.Regenerate()
            Catch ex As Exception
            End Try

            ' Status checks guard against committing or rolling back a subtransaction that is no
            ' longer started.
            If oSubTrans.GetStatus() = TransactionStatus.Started Then
                oSubTrans.Commit()
            End If

            Return oElementOnFace
        Catch ex As Exception
            If oSubTrans.GetStatus() = TransactionStatus.Started Then
                oSubTrans.RollBack()
            End If

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same face placement, but with a zero reference direction and no subtransaction or Try around
    ''' creation, so creation errors propagate to the caller.
    ''' </summary>
    Private Function InsetElementFace(ByVal uiApp As UIApplication,
                               ByVal point As XYZ,
                               ByVal face As Face,
                               ByVal familySymbol As FamilySymbol) As FamilyInstance


        Dim referenceDirection As New XYZ(0, 0, 0)

        Dim oElementOnFace As FamilyInstance =
                uiApp.ActiveUIDocument.Document.Create.
                NewFamilyInstance(face,
                 point,
           referenceDirection,
                   familySymbol)

        Try
            uiApp.ActiveUIDocument.Document.Regenerate()
        Catch ex As Exception
        End Try

        Return oElementOnFace

    End Function

    ''' <summary>
    ''' Turns the instance by up to four quarter turns about the face normal through point, stopping
    ''' as soon as Check4RotateZ1 accepts its facing. The check runs before each turn, so after the
    ''' fourth turn (a full 360 degrees) the instance is back where it started and that state is not
    ''' checked again. oLine is not used by the loop.
    ''' </summary>
    Private Sub RotateZ1(ByVal uiApp As UIApplication,
                   ByRef oFamilyInstance As FamilyInstance,
                     ByVal oLine As Line,
                   ByVal point As XYZ,
                   ByVal oPlanarFace As PlanarFace,
                   ByVal relatedElement As Element)

        Try

            For i As Integer = 1 To 4


                If Check4RotateZ1(oFamilyInstance, relatedElement) = True Then

                    Exit Sub
                End If

                ' The unbound rotation axis is rebuilt each pass from the same normal and point,
                ' so every turn is about the same axis.
                Dim normal As XYZ = oPlanarFace.Normal.Normalize

                Dim rotationLineNormal As Line =
                            LineUtils.NewLineUnbound(
                                point,
                    normal)


                Rotate(uiApp,
                       oFamilyInstance,
                        point,
                                Math.PI / 2,
                        rotationLineNormal)

            Next

            Dim test = ""

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Accepts a facing orientation only if it points upward (Z above 0.001). Straight up, within
    ''' 0.001, always passes. Otherwise the angle between facing and +Z is compared with the related
    ''' element's tilt from horizontal. When the parameter read from the element is non-zero, that
    ''' angle only has to be smaller than |tilt| + |parameter|. When the parameter is zero, it has
    ''' to equal the tilt within 0.001. Every path that reaches the end returns False, Visual
    ''' Basic's default for Boolean.
    ''' </summary>
    Function Check4RotateZ1(ByVal familyInstance As FamilyInstance,
                     ByVal relatedElement As Element) As Boolean

        If familyInstance.FacingOrientation.Z > 1 / 1000 Then

            If Math.Abs(familyInstance.FacingOrientation.Z - 1) < 1 / 1000 Then
                Return True
            End If

            Dim oValue As Double = ParameterUtils.
                GetParameterValueAsDoubleNotNullable(relatedElement,
                                                     CType(-1001586, BuiltInParameter))


            If Math.Abs(oValue) > 1 / 1000 Then

                Dim AngleWithHorizontalPlain =
                    AngleUtils.GetAngleWithHorizontalPlain(relatedElement)

                ' Example: a facing of (0,0.6,0.8) has Z 0.8, so it passes the first test but not
                ' the straight-up test; its angle to +Z is acos(0.8), about 0.6435 radians.
                Dim deviation1 As Double =
                    familyInstance.FacingOrientation.AngleTo(New XYZ(0, 0, 1))
                Dim deviation As Double = Math.Abs(AngleWithHorizontalPlain) _
                                         + Math.Abs(oValue)

                If Math.Abs(deviation1) < deviation Then
                    Return True
                End If
            Else
                ' Zero-parameter branch: an exact tilt match is required instead of an upper
                ' bound.
                Dim AngleWithHorizontalPlain =
                   AngleUtils.GetAngleWithHorizontalPlain(relatedElement)

                Dim deviation1 As Double =
                    familyInstance.FacingOrientation.AngleTo(New XYZ(0, 0, 1))

                ' tolerance 0,001
                If Math.Abs(AngleWithHorizontalPlain - deviation1) < 1 / 1000 Then
                    Return True
                End If

            End If

        End If

    End Function

#End Region

#Region "PointToStringAndBack"

    ''' <summary>
    ''' Maps a host type to its localized UI label; members without a label fall back to the enum
    ''' name. The String overload below reverses this mapping.
    ''' </summary>
    Friend Shared Function TranslateHostTypeName(
   ByVal oHostType As ByCategory.RulesConfiguration.HostType) As String

        Select Case oHostType

            Case ByCategory.RulesConfiguration.HostType.LocationPoint
                Return Localization.GetString("labelLocationPoint")

            Case ByCategory.RulesConfiguration.HostType.Line
                Return Localization.GetString("labelLine")

            Case ByCategory.RulesConfiguration.HostType.Ceiling
                Return Localization.GetString("labelCeiling")

            Case ByCategory.RulesConfiguration.HostType.Wall
                Return Localization.GetString("labelWall")

            Case ByCategory.RulesConfiguration.HostType.Face
                Return Localization.GetString("labelFace")


            Case ByCategory.RulesConfiguration.HostType.AreaPlan
                Return Localization.GetString("labelAreaPlan")

            Case Else
                Return oHostType.ToString()

        End Select

    End Function

    ''' <summary>
    ''' Reverse of the label mapping, matched against labels looked up in the current localization.
    ''' A string that matches no label reaches the end of the function and returns the enum's
    ''' default (zero) value rather than an error, so callers cannot tell "unknown" apart from that
    ''' member.
    ''' </summary>
    Friend Shared Function TranslateHostTypeName(
          ByVal hostTypeString As String) As ByCategory.RulesConfiguration.HostType

        Select Case hostTypeString

            Case Localization.GetString("labelLocationPoint")

                Return ByCategory.RulesConfiguration.HostType.LocationPoint

            Case Localization.GetString("labelLine")
                Return ByCategory.RulesConfiguration.HostType.Line

            Case Localization.GetString("labelCeiling")
                Return ByCategory.RulesConfiguration.HostType.Ceiling


            Case Localization.GetString("labelWall")
                Return ByCategory.RulesConfiguration.HostType.Wall

            Case Localization.GetString("labelFace")
                Return ByCategory.RulesConfiguration.HostType.Face


            Case Localization.GetString("labelAreaPlan")
                Return ByCategory.RulesConfiguration.HostType.AreaPlan

        End Select


    End Function
#End Region

#Region "LineHost"



    ''' <summary>
    ''' Builds sample points along a curve between its end parameters, adjusted by startExtention
    ''' and endExtention. Both are added, so a positive endExtention goes past the end and a
    ''' positive startExtention moves the start inward. With fixNumber, number points are spread
    ''' evenly from start to end. Otherwise points are stepped by distance according to
    ''' justification. Each pass is capped at 1000 points, a 0.001 tolerance lets the bound itself
    ''' be included, and any exception returns Nothing.
    ''' </summary>
    Private Function GetPointsOnLine(ByVal oCurve As Curve,
                                            ByVal startExtention As Double,
                                            ByVal endExtention As Double,
                                                   ByVal fixNumber As Boolean,
                                                   ByVal number As Integer,
                                                   ByVal distance As Double,
                                                   ByVal justification As String) As List(Of XYZ)

        Try

            ' Evaluate is called with False below, so these raw end parameters keep the curve's
            ' own parameter units rather than a normalized 0 to 1 range.
            Dim parameterOfLineStart As Double =
                     oCurve.GetEndParameter(0)

            Dim parameterOfLineEnd As Double =
                     oCurve.GetEndParameter(1)

            Dim StartPoint As Double =
                    parameterOfLineStart + startExtention
            Dim EndPoint As Double =
                   parameterOfLineEnd + endExtention

            Dim length = Math.Abs(EndPoint - StartPoint)

            Dim ElementsSpacing As Double = 0

            Dim pointsOnLine As New List(Of XYZ)


            If fixNumber = True Then

                ' Example: parameters 0 to 10 with number 5 give spacing 2.5 and points at 0, 2.5,
                ' 5, 7.5 and 10. A number of 1 divides by zero, which gives an infinite spacing in
                ' Double, so only the start point is produced.
                ElementsSpacing = length / (number - 1)

                Dim parameterOnLine As Double = StartPoint

                For i As Integer = 0 To 999
                    If parameterOnLine > EndPoint + 1 / 1000 Then
                        Exit For
                    Else

                        Dim point =
                     oCurve.Evaluate(parameterOnLine, False)

                        pointsOnLine.Add(point)

                        parameterOnLine = parameterOnLine +
                             ElementsSpacing

                    End If
                Next

                Return pointsOnLine

            Else
                ElementsSpacing = distance

                Select Case justification

                    ' "S": step forward from the start. With 0 to 10 and distance 3, the points
                    ' are at 0, 3, 6 and 9.
                    Case "S"

                        Dim parameterOnLine As Double = StartPoint

                        For i As Integer = 0 To 999
                            If parameterOnLine > EndPoint + 1 / 1000 Then
                                Exit For
                            Else

                                Dim point =
                             oCurve.Evaluate(parameterOnLine, False)

                                pointsOnLine.Add(point)

                                parameterOnLine = parameterOnLine +
                                     ElementsSpacing

                            End If
                        Next

                        Return pointsOnLine

                    ' "E": step backward from the end. With 0 to 10 and distance 3, the points are
                    ' at 10, 7, 4 and 1, so the list runs end to start.
                    Case "E"

                        Dim parameterOnLine As Double = EndPoint

                        For i As Integer = 0 To 999
                            If parameterOnLine < StartPoint - 1 / 1000 Then
                                Exit For
                            Else

                                Dim point =
                             oCurve.Evaluate(parameterOnLine, False)

                                pointsOnLine.Add(point)

                                parameterOnLine = parameterOnLine -
                                     ElementsSpacing

                            End If
                        Next

                        Return pointsOnLine


                    ' "SE": step from each end toward the middle. With 0 to 10 and distance 3, the
                    ' first pass gives 0 and 3 and the second gives 10 and 7. A point lying
                    ' exactly on the middle is excluded by both passes' tolerances.
                    Case "SE"

                        Dim middlePoint As Double = StartPoint + length / 2

                        Dim parameterOnLine As Double = StartPoint

                        For i As Integer = 0 To 999
                            If parameterOnLine > middlePoint - 1 / 1000 Then
                                Exit For
                            Else

                                Dim point =
                             oCurve.Evaluate(parameterOnLine, False)

                                pointsOnLine.Add(point)

                                parameterOnLine = parameterOnLine +
                                     ElementsSpacing

                            End If
                        Next

                        parameterOnLine = EndPoint

                        For i As Integer = 0 To 999
                            If parameterOnLine < middlePoint + 1 / 1000 Then
                                Exit For
                            Else

                                Dim point =
                             oCurve.Evaluate(parameterOnLine, False)

                                pointsOnLine.Add(point)

                                parameterOnLine = parameterOnLine -
                                     ElementsSpacing

                            End If
                        Next

                        Return pointsOnLine


                    ' "C": step outward from the middle. With 0 to 10 and distance 3, the points
                    ' are at 5 and 8 first, then at 2. The second pass starts one spacing below
                    ' the middle so the middle point is not added twice.
                    Case "C"

                        Dim middlePoint As Double = StartPoint + length / 2

                        Dim parameterOnLine As Double = middlePoint

                        For i As Integer = 0 To 999
                            If parameterOnLine > EndPoint + 1 / 1000 Then
                                Exit For
                            Else

                                Dim point =
                             oCurve.Evaluate(parameterOnLine, False)

                                pointsOnLine.Add(point)

                                parameterOnLine = parameterOnLine +
                                     ElementsSpacing

                            End If
                        Next

                        parameterOnLine = middlePoint - ElementsSpacing

                        For i As Integer = 0 To 999
                            If parameterOnLine < StartPoint - 1 / 1000 Then
                                Exit For
                            Else

                                Dim point =
                             oCurve.Evaluate(parameterOnLine, False)

                                pointsOnLine.Add(point)

                                parameterOnLine = parameterOnLine -
                                     ElementsSpacing

                            End If
                        Next


                        Return pointsOnLine


                End Select

                ' Reached only by an unrecognized justification, which yields an empty list.
                Return pointsOnLine

            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function


#End Region

#Region "PointFaceHost"

    ''' <summary>
    ''' Places one face-hosted instance for each row of _relatedElements1 whose element is in the
    ''' active document and has a point or curve location; a curve contributes its midpoint. Each
    ''' row is processed inside its own Try, so one failing row is skipped without stopping the
    ''' rest. One ParameterChanger is shared across all rows.
    ''' </summary>
    Public Sub InsetElementsPointFace(ByVal uiApp As UIApplication,
                     ByVal oFamilySymbol As FamilySymbol,
                     ByVal oElementSet As InsertedElementData,
                    ByVal top As Boolean,
                     ByVal rotateInsertedElements As Boolean,
                     ByVal rewriteParameters As Boolean)


        Dim oParameterChanger As New ParameterChanger(_relatedElements1)

        Dim row As DataRow
        Dim oElement As Element

        For Each row In _relatedElements1.Rows
            Try

                ' This is an implicit cast from the row value; a DBNull or non-element value
                ' throws and the row is skipped by the Catch.
                oElement = row.Item("ElementObject")

                Dim oFamilyInstance As FamilyInstance

                If DocumentUtils.IsActiveUIDocument(uiApp, oElement.Document) = False Then
                    Continue For
                End If

                If oElement.Location Is Nothing Then
                    Continue For
                End If


                Dim oPoint As XYZ = Nothing

                Dim locationV As Location = oElement.Location

                If TypeOf locationV Is LocationPoint Then

                    Dim locationP As LocationPoint = oElement.Location

                    oPoint = locationP.Point

                End If

                If TypeOf locationV Is LocationCurve Then

                    Dim locationC As LocationCurve = locationV

                    oPoint = CurveUtils.GetMiddlePointOfCurve(locationC.Curve)

                End If

                If oPoint Is Nothing Then
                    Continue For
                End If


                ' top is passed through to the placement helper; both trailing arguments are
                ' Nothing here.
                oFamilyInstance = InsetElementPointFace(uiApp,
                                                                    oElement,
                                                                    oFamilySymbol,
                                                                    oPoint,
                                                                    top,
                                                    Nothing, Nothing)

                Try
                    uiApp.ActiveUIDocument.Document.Regenerate()
                Catch ex As Exception
                End Try

                ProceedFaceFamilyInstance(uiApp,
                                            oElement,
                                            oFamilyInstance,
                   oParameterChanger,
                   oElementSet,
                        rotateInsertedElements,
                         rewriteParameters)

            Catch ex As Exception

            End Try


        Next

    End Sub

    ''' <summary>
    ''' Finishes a newly placed instance: it records the pair, optionally rotates it by angle and
    ''' optionally copies parameters from the source. It then writes the source's level Id into a
    ''' parameter of the instance. A Nothing instance skips all of that and only regenerates.
    ''' </summary>
    Private Sub ProceedFaceFamilyInstance(
                                   ByVal uiApp As UIApplication,
                                   ByRef relatedElement As Element,
                                   ByRef oFamilyInstance As FamilyInstance,
                                   ByRef oParameterChanger As ParameterChanger,
                                   ByVal oElementSet As InsertedElementData,
                                   ByVal rotateInsertedElements As Boolean,
                                   ByVal rewriteParameters As Boolean,
                        Optional ByVal angle As Double = 0
                                   )

        If oFamilyInstance IsNot Nothing Then

            oElementSet.AddItem(relatedElement, oFamilyInstance)

            If rotateInsertedElements = True Then

                Rotate(uiApp, relatedElement, oFamilyInstance, angle, False)
            End If


            If rewriteParameters = True Then
                oParameterChanger.Change(relatedElement, oFamilyInstance, True)

                ' This flag records that parameters were rewritten for the rows in this run; it is
                ' only ever set here, never cleared.
                _relatedElementsParametersChanged = True

            End If


            Try

                ' The level is resolved through ElementInfo rather than the element's own LevelId;
                ' errors while resolving or writing it are ignored, so the instance stays placed
                ' even without a level.
                Dim levelElementInfo As New ElementInfo(relatedElement,
                                                 True,
                                                 Nothing,
                                                 Nothing)

                Dim hostLevel = levelElementInfo.LevelObject

                If hostLevel IsNot Nothing Then

                    Dim levelId = hostLevel.Id

                    ParameterUtils.SetParameterValue(oFamilyInstance,
                                  CType(-1001365, BuiltInParameter),
                                     levelId)

                End If

            Catch ex As Exception
            End Try

        End If

        Try
            uiApp.ActiveUIDocument.Document.Regenerate()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Picks, from parallel lists of points and faces, the highest point when top is True, or the
    ''' lowest otherwise, and outputs it together with its face. Faces are read only for the two
    ''' listed geometry types, so for any other type the selected face is Nothing. faces must have
    ''' at least as many entries as points in those cases. An exception clears both outputs.
    ''' </summary>
    Private Sub GetSelectedFaceData(ByVal points As List(Of XYZ),
                                      ByVal top As Boolean,
                                    oElementGeometryType As ElementGeometryType,
                         ByRef facesLocal As List(Of Face),
                         ByRef faces As List(Of Face),
                         ByRef oSelectedFace As Face,
                         ByRef oSelectedPoint As XYZ)
        Try

            oSelectedFace = Nothing
            oSelectedPoint = Nothing

            ' The start value is chosen so the first point always wins the comparison.
            Dim elevation As Double = Double.MaxValue

            If top = True Then
                elevation = Double.MinValue
            End If

            For i As Integer = 0 To points.Count - 1

                Dim oFace As Face =
                    Nothing

                If oElementGeometryType = TelveTor.Geometry.ElementGeometryType.TITLE_TEXT2 OrElse
                      oElementGeometryType = TelveTor.Geometry.ElementGeometryType.LinesFromElementGeometry Then

                    oFace = faces(i)
                End If

                Dim oPointElevation As Double = points(i).Z

                If top = True Then

                    ' The 0.001 tolerance lets a later point of nearly equal height replace the
                    ' earlier one. For example, with Z values 3.0, 3.0005 and 2.0 and top set, the
                    ' second point is kept; if its Z were 2.9995 it would still replace the first.
                    If oPointElevation + 1 / 1000 > elevation Then
                        oSelectedFace = oFace
                        elevation = oPointElevation
                        oSelectedPoint = points(i)
                    End If
                Else

                    If oPointElevation - 1 / 1000 < elevation Then
                        oSelectedFace = oFace
                        elevation = oPointElevation
                        oSelectedPoint = points(i)
                    End If
                End If

            Next

        Catch ex As Exception
            oSelectedFace = Nothing
            oSelectedPoint = Nothing
        End Try

    End Sub


#End Region

End Class
