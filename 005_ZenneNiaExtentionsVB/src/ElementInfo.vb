' Collects descriptive data about a single model element into one object so that lists of elements
' can be compared, cloned and exported as rows. The full constructor runs the whole pipeline in a
' fixed order: identity and category, family and type names, the space, the room, the host, the
' level, the computed areas, the mark, and the system values. After that, the Space, Room and
' HostElement references stay available to the other members. Measurement properties read
' instance, type or "corrected" parameters and fall back to Size and Area. CollecParameters lazily
' fills two name-keyed parameter tables. ElementInfoList2DataTable turns a sequence of instances
' into a DataTable with one row per element.
Imports Autodesk.Revit.DB
Imports TelveTor.ElementExtentions
Imports TelveTor.ElementUtils
Imports ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
Imports ZenneNia.UnitUtilities

''' <summary>
''' Public fields are plain storage that the full constructor fills once; nothing recomputes them
''' later. Protected and private fields back the read-only properties and the lazily built parameter
''' tables.
''' </summary>
Public Class ElementInfo
    Implements IEquatable(Of ElementInfo)
    Implements ICloneable

    ''' <summary>
    ''' Names of instance parameters that the Corrected properties read and write by name. A stored
    ''' value below 0.001 counts as unset, and the matching computed value is returned instead.
    ''' </summary>
    Friend Const CorrectedAreaParamName As String = "A"
    Friend Const CorrectedLengthParamName As String = "l"
    Friend Const CorrectedHeightParamName As String = "h"
    Friend Const CorrectedPerimeterParamName As String = "P"

    ''' <summary>
    ''' Holds the element's integer id. It stays 0 when the object is built with initFull False or
    ''' through EmptyElementinfo.
    ''' </summary>
    Public Id As Integer
    ''' <summary>
    ''' Holds only the file name of the owning document. FullId uses the full path instead.
    ''' </summary>
    Public Document As String

    ''' <summary>
    ''' Id-DocumentName
    ''' </summary>
    ''' <remarks></remarks>
    Public FullId As String
    Public FamilyTypeName As String
    Public Department As String
    Public RoomNumber As String
    Public RoomName As String
    Public Level As String
    Public SpaceNumber As String
    Public SpaceName As String
    Public ZoneName As String
    Public Phase As String
    Public Category As String
    Public Family As String
    Public [Type] As String
    Public Functionality As String
    Public HostElement As Element
    Public SystemType As String
    Public SystemName As String
    Public LevelSection As String
    Public HostID As String
    Public HostMark As String
    Public HostType As String
    Public HostFamily As String
    Public Mark As String
    ''' <summary>
    ''' Set by the constructor from ElementInfoCS.GetRoom, or from the space's Room as a fallback.
    ''' </summary>
    Protected _room As Architecture.Room
    ''' <summary>
    ''' Set at the end of the constructor, or by SetSpaceByRoom when no space was found directly.
    ''' </summary>
    Protected _space As Mechanical.Space
    ''' <summary>
    ''' Keyed by Definition.Name. CollecParameters fills it on first access through Parameters, and
    ''' it holds Parameter objects rather than values.
    ''' </summary>
    Private _parameters As New Hashtable

    Private _typeParameters As New Hashtable
    Private _Area As Double
    ''' <summary>
    ''' Computed by CalculateLevelSectionWallArea. Unlike Area, it takes HOST_AREA_COMPUTED even
    ''' when that value is 0.
    ''' </summary>
    Private _levelSectionWallArea As Double
    Private _CategoryID As Integer
    Private _LevelSectionsElements As List(Of Level)
    Protected _Element As Element
    ''' <summary>
    ''' Passed to LevelUtils.GetLevelName in the constructor. SetLevelObjectByName can also assign
    ''' it when exactly one level carries the stored name.
    ''' </summary>
    Private _levelObject As Level = Nothing
    Private _hostCategoryId As Integer

    Public ReadOnly Property LevelObject As Level
        Get
            Return _levelObject
        End Get
    End Property

    ''' <summary>
    ''' Assigned in GetHostData only on the HOST_ID_PARAM and super-component paths. Hosts found any
    ''' other way leave it at 0.
    ''' </summary>
    Public Property HostCategoryId As Integer
        Get
            Return _hostCategoryId
        End Get
        Set(value As Integer)
            _hostCategoryId = value
        End Set
    End Property

    Public ReadOnly Property Element As Element
        Get
            Return _Element
        End Get
    End Property

    ''' <summary>
    ''' Comes straight from Size, so it depends on the category-specific parameters, or on Area when
    ''' only one dimension is available.
    ''' </summary>
    Public ReadOnly Property Height() As Double
        Get
            Return Size.Height
        End Get
    End Property

    ''' <summary>
    ''' Uses the CorrectedHeightParamName parameter when it is present and at least 0.001, converted
    ''' with MyUnit for DUT_METERS. Otherwise it returns Height. The setter does nothing when the
    ''' element lacks the parameter.
    ''' </summary>
    Public Property CorrectedHeight() As Double
        Get
            Dim heightParameter As Parameter = Element.get_Parameter(ElementInfo.CorrectedHeightParamName)
            If Not heightParameter Is Nothing Then
                Dim value As Double = heightParameter.AsDouble
                ' Stored values near zero count as unset. For example, a value of 0.0005 returns
                ' Height rather than a near-zero corrected height.
                If value < 0.001 Then Return Height
                Return MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, value)
            End If
            Return Height
        End Get
        Set(value As Double)
            ' The setter writes through the Revit Parameter, so the caller must have an open
            ' transaction on the element's document.
            Dim heightParameter As Parameter = Element.get_Parameter(ElementInfo.CorrectedHeightParamName)
            If Not heightParameter Is Nothing Then heightParameter.Set(MyUnit.CovertToAPI(value, DisplayUnitType.DUT_METERS))
        End Set
    End Property

    ''' <summary>
    ''' Tries ROOM_PERIMETER first, then HOST_PERIMETER_COMPUTED, and both are converted for
    ''' DUT_METERS. Only when neither parameter exists does it derive a rectangle perimeter from
    ''' Size.
    ''' </summary>
    Public ReadOnly Property Perimeter() As Double
        Get
            Dim Parameter As Parameter = Element.get_Parameter(BuiltInParameter.ROOM_PERIMETER)
            If Not Parameter Is Nothing Then Return MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, Parameter.AsDouble)
            Parameter = Element.get_Parameter(BuiltInParameter.HOST_PERIMETER_COMPUTED)
            If Not Parameter Is Nothing Then Return MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, Parameter.AsDouble)
            ' Rectangle fallback: a size of 2 by 3 gives 2*2 + 3*2 = 10. A zero Size gives 0.
            Dim elementSize As Drawing.SizeF = Me.Size
            Return elementSize.Width * 2 + Me.Size.Height * 2
        End Get
    End Property

    ''' <summary>
    ''' Follows the same rule as CorrectedHeight. A CorrectedPerimeterParamName value of at least
    ''' 0.001 wins, and otherwise Perimeter is returned.
    ''' </summary>
    Public Property CorrectedPerimeter() As Double
        Get
            Dim Parameter As Parameter = Element.get_Parameter(ElementInfo.CorrectedPerimeterParamName)
            If Not Parameter Is Nothing Then
                Dim value As Double = Parameter.AsDouble
                If value < 0.001 Then Return Perimeter
                Return MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, value)
            End If
            Return Perimeter
        End Get
        Set(value As Double)
            Dim heightParameter As Parameter = Element.get_Parameter(ElementInfo.CorrectedPerimeterParamName)
            If Not heightParameter Is Nothing Then heightParameter.Set(MyUnit.CovertToAPI(value, DisplayUnitType.DUT_METERS))
        End Set
    End Property

    ''' <summary>
    ''' The constructor fills this from CalculateArea. Size divides by it when only one dimension
    ''' parameter is found.
    ''' </summary>
    Public Property Area() As Double
        Get
            Return _Area
        End Get
        Set(value As Double)
            _Area = value
        End Set
    End Property

    Public Property levelSectionWallArea() As Double
        Get
            Return _levelSectionWallArea
        End Get
        Set(value As Double)
            _levelSectionWallArea = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the CorrectedAreaParamName parameter converted for DUT_SQUARE_METERS when it is at
    ''' least 0.001. Otherwise it returns the stored Area, and the setter writes the converted value
    ''' back to the element.
    ''' </summary>
    Public Property CorrectedArea() As Double
        Get
            Dim Parameter As Parameter = Element.get_Parameter(ElementInfo.CorrectedAreaParamName)
            If Not Parameter Is Nothing Then
                Dim value As Double = Parameter.AsDouble
                If value < 0.001 Then Return Area
                Return MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, value)
            End If
            Return Area
        End Get
        Set(value As Double)
            Dim parameter As Parameter = Element.get_Parameter(ElementInfo.CorrectedAreaParamName)
            If Not parameter Is Nothing Then parameter.Set(MyUnit.CovertToAPI(value, DisplayUnitType.DUT_SQUARE_METERS))
        End Set
    End Property

    Public ReadOnly Property CategoryID() As Integer
        Get
            Return _CategoryID
        End Get
    End Property

    ''' <summary>
    ''' Lazily triggers CollecParameters when the table is empty. An element type with no parameters
    ''' is therefore re-scanned on every access.
    ''' </summary>
    Public ReadOnly Property TypeParameters() As Hashtable
        Get
            If _typeParameters Is Nothing OrElse _typeParameters.Count = 0 Then
                Me.CollecParameters()
            End If
            Return _typeParameters
        End Get
    End Property

    Public ReadOnly Property Room() As Architecture.Room
        Get
            Return _room
        End Get
    End Property

    Public ReadOnly Property Space() As Mechanical.Space
        Get
            Return _space
        End Get
    End Property

    ''' <summary>
    ''' Lazily triggers CollecParameters on first use. This also fills TypeParameters, because both
    ''' tables are built in the same call.
    ''' </summary>
    Public ReadOnly Property Parameters() As Hashtable
        Get
            If _parameters Is Nothing OrElse _parameters.Count = 0 Then
                Me.CollecParameters()
            End If
            Return _parameters
        End Get
    End Property

    ''' <summary>
    ''' Returns a new object from the private constructor on every call. Element is Nothing, so
    ''' CollecParameters returns immediately for it.
    ''' </summary>
    Public Shared ReadOnly Property EmptyElementinfo As ElementInfo
        Get
            Return New ElementInfo
        End Get
    End Property

    ''' <summary>
    ''' Identity is the FullId string, which combines the element id with the document path. The
    ''' same id in two different documents is therefore not equal.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As ElementInfo) As Boolean _
                Implements IEquatable(Of ElementInfo).Equals
        Return Me.FullId = other.FullId
    End Function

    ''' <summary>
    ''' The hash uses only Id, while Equals compares FullId.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id.GetHashCode
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' With initFull False, only the element reference is stored and every other field keeps its
    ''' default value. Otherwise the steps below must run in order: the space feeds the room lookup,
    ''' the room feeds the space-by-room fallback, and the host feeds the level fallback and
    ''' HostMark.
    ''' </summary>
    Public Sub New(ByVal element As Element, Optional ByVal initFull As Boolean = True, Optional ByVal linkedDocuments As List(Of Document) = Nothing,
                   Optional ByVal documentsInfo As List(Of DocumentInfo) = Nothing)
        _Element = element
        If Not initFull Then Return
        Dim str As String
        Dim value As Object
        Dim markValue As Object
        Dim parameter As Parameter = Nothing
        Me.Id = element.Id.IntegerValue
        ' Keeps just the file name, so elements from documents with the same file name in
        ' different folders share this value. FullId still tells them apart.
        Me.Document = System.IO.Path.GetFileName(element.Document.PathName)
        SetFullId()
        Dim myPhase As Phase = PhaseUtils.GetPhase(element)
        If myPhase IsNot Nothing Then Me.Phase = myPhase.Name
        If element.Category IsNot Nothing Then
            Me._CategoryID = element.Category.Id.IntegerValue
            Me.Category = element.Category.Name
        End If

        ' A Space element is its own space. GetFamilyAndTypeInfo may replace this with a
        ' FamilyInstance's Space.
        Dim elementSpace As Mechanical.Space = Nothing
        If TypeOf element Is Mechanical.Space Then
            elementSpace = DirectCast(element, Mechanical.Space)
        End If
        ' Fills Family, Type and FamilyTypeName through ByRef arguments. For family instances it
        ' can also overwrite elementSpace.
        ElementInfo.GetFamilyAndTypeInfo(element, Me.Family, Me.Type, Me.FamilyTypeName, elementSpace)

        ' For an Area element with a point location, the space at that point replaces any earlier
        ' value. The lookup is limited to the element's phase when a phase is known.
        If TypeOf element Is Area AndAlso TypeOf element.Location Is LocationPoint Then
            If Not myPhase Is Nothing Then
                elementSpace = element.Document.GetSpaceAtPoint(DirectCast(element.Location, LocationPoint).Point, myPhase)
            Else
                elementSpace = element.Document.GetSpaceAtPoint(DirectCast(element.Location, LocationPoint).Point)
            End If
        End If

        ' This is the last attempt to find a space. Any exception from the lookup is swallowed and
        ' leaves the space as Nothing.
        If elementSpace Is Nothing Then
            Try
                elementSpace = ElementInfoCS.GetSpace(element, documentsInfo)
            Catch
            End Try
        End If

        ' Space number, name and zone come from the found space. A Zone element without a space
        ' uses its own name as ZoneName.
        If Not elementSpace Is Nothing Then
            Me.SpaceNumber = elementSpace.Number
            parameter = elementSpace.get_Parameter(BuiltInParameter.ROOM_NAME)
            If Not parameter Is Nothing Then
                Me.SpaceName = parameter.AsString
            End If
            parameter = elementSpace.get_Parameter(BuiltInParameter.MECH_ZONE_NAME)
            If Not parameter Is Nothing Then
                Me.ZoneName = parameter.AsString
            End If
        Else
            If TypeOf element Is Mechanical.Zone Then
                Me.ZoneName = element.Name
            End If
        End If

        ' linkedDocuments is handed to the room lookup, so rooms in linked models may be found.
        Me._room = ElementInfoCS.GetRoom(Me.Element, linkedDocuments)
        If Me.Room Is Nothing AndAlso Not elementSpace Is Nothing Then
            If Not (elementSpace.Room Is Nothing) Then
                Me._room = elementSpace.Room
            Else
                ' The space has no Room object here, so only the associated room number and name
                ' are copied. Department stays empty in this case.
                Dim roomNumberParameter As Parameter = elementSpace.get_Parameter(BuiltInParameter.SPACE_ASSOC_ROOM_NUMBER)
                If Not roomNumberParameter Is Nothing Then
                    Me.RoomNumber = roomNumberParameter.AsString
                End If
                Dim roomNameParameter As Parameter = elementSpace.get_Parameter(BuiltInParameter.SPACE_ASSOC_ROOM_NAME)
                If Not roomNameParameter Is Nothing Then
                    Me.RoomName = roomNameParameter.AsString
                End If
            End If
        End If
        ' Values read from the Room overwrite any room number and name copied from the space.
        If Not Me.Room Is Nothing Then
            parameter = Me.Room.get_Parameter(BuiltInParameter.ROOM_DEPARTMENT)
            If Not parameter Is Nothing Then
                Me.Department = parameter.AsString
            End If
            parameter = Me.Room.get_Parameter(BuiltInParameter.ROOM_NAME)
            If Not parameter Is Nothing Then
                Me.RoomName = parameter.AsString
            End If
            parameter = Me.Room.get_Parameter(BuiltInParameter.ROOM_NUMBER)
            If Not parameter Is Nothing Then
                Me.RoomNumber = parameter.AsString
            End If
        End If
        ' Must run before the level lookup and the HostMark step, because both read HostElement.
        GetHostData()
        ' The element's own level wins. The host's level is used only when the element yields
        ' none, for example when a hosted element reports no level.
        Me.Level = LevelUtils.GetLevelName(element, Me._levelObject)
        If Me.Level Is Nothing AndAlso Not Me.HostElement Is Nothing Then
            Me.Level = LevelUtils.GetLevelName(Me.HostElement, Me._levelObject)
        End If

        ' The category name is prepended. For example, a category "Doors" and a FamilyTypeName
        ' "Single : 900" become "Doors : Single : 900", and an empty FamilyTypeName becomes just
        ' "Doors".
        If String.IsNullOrEmpty(Me.FamilyTypeName) Then
            Me.FamilyTypeName = Me.Category
        Else
            Me.FamilyTypeName = String.Concat(New String() {Me.Category, " : ", Me.FamilyTypeName})
        End If

        ' Area is stored before anything that calls Size, because Size divides by it when only one
        ' dimension is known.
        Area = CalculateArea(element)
        levelSectionWallArea = CalculateLevelSectionWallArea(element)

        ' The mark is converted with CStr, so the column receives the parameter value as text.
        markValue = ParameterUtils.GetParameterValue(element, BuiltInParameter.ALL_MODEL_MARK)
        If (Not markValue Is Nothing) Then
            Me.Mark = CStr(markValue)
        End If
        value = ParameterUtils.GetParameterValue(element, BuiltInParameter.RBS_SYSTEM_NAME_PARAM)
        If Not value Is Nothing Then
            Me.SystemName = CStr(value)
        End If
        ' Reads the duct or piping system type. Any failure leaves SystemType as Nothing.
        SetSystemType()
        ' The host's own mark is read only when GetHostData resolved a host element.
        If Not Me.HostElement Is Nothing Then
            str = CStr(ParameterUtils.GetParameterValue(HostElement, BuiltInParameter.ALL_MODEL_MARK))
            If Not str Is Nothing Then
                Me.HostMark = CStr(str)
            End If
        End If

        ' Space resolution order: a space found directly is stored first. When none was found and
        ' a room exists, the space is looked up from the room's location.
        If Not (elementSpace) Is Nothing Then
            Me._space = elementSpace
        End If
        If elementSpace Is Nothing And Not Me.Room Is Nothing Then
            Me.SetSpaceByRoom()
        End If
        ' A second space-by-room attempt for one specific category id, made when a room is known
        ' but no space was assigned yet.
        If (Not Me.Room Is Nothing) AndAlso Me.Space Is Nothing AndAlso element.Category.Id.IntegerValue = -2000014 Then
            Me.SetSpaceByRoom()
        End If

        GetLevelSectionData()
    End Sub

    ''' <summary>
    ''' Matches the stored Level name against every Level in the element's document. It assigns only
    ''' when exactly one level matches, so zero or several matches keep the previous value.
    ''' </summary>
    Friend Sub SetLevelObjectByName()
        If Me.Level Is Nothing Then Return
        Dim elems As HashSet(Of Element) = CollectorUtils.GetElementsByType(Me.Element.Document, GetType(Level))
        Dim query As IEnumerable(Of Level) = From elem As Element In elems
                                             Let lev As Level = DirectCast(elem, Level)
                                             Where lev.Name = Me.Level
                                             Select lev
        If query.Count = 1 Then
            Me._levelObject = query.First
        End If
    End Sub

    ''' <summary>
    ''' FullId has the form "&lt;id&gt;-&lt;full document path&gt;". For example, id 123 gives
    ''' "123-" followed by the path. Any exception leaves FullId unchanged.
    ''' </summary>
    Friend Sub SetFullId()
        Try
            Me.FullId = _Element.Id.IntegerValue.ToString() & "-" & _Element.Document.PathName
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Looks up the space at the room's location point. If none is found there, it falls back to
    ''' ElementInfoCS.GetSpace for this element with no document list.
    ''' </summary>
    Private Sub SetSpaceByRoom()
        Try
            ' The DirectCast fails for a room whose Location is not a LocationPoint. The outer
            ' Catch then leaves the space and its fields untouched.
            Dim point As LocationPoint = DirectCast(Me.Room.Location, LocationPoint)
            Dim roomSpace As Mechanical.Space = _Element.Document.GetSpaceAtPoint(point.Point)
            ' The inner Try keeps a failing fallback lookup from skipping the assignment block.
            If roomSpace Is Nothing Then
                Try
                    roomSpace = ElementInfoCS.GetSpace(Me.Element, Nothing)
                Catch
                End Try
            End If
            If (Not roomSpace Is Nothing) Then
                Me._space = roomSpace
                Dim parameter As Parameter = roomSpace.get_Parameter(BuiltInParameter.ROOM_NAME)
                If Not parameter Is Nothing Then
                    Me.SpaceName = parameter.AsString
                End If
                Me.SpaceNumber = roomSpace.Number
            End If
        Catch exception As Exception
        End Try
    End Sub

    Friend Sub GetLevelSectionData()
    End Sub

    ''' <summary>
    ''' Resolves the host through successive sources, each tried only while the earlier ones found
    ''' nothing. The order is HOST_ID_PARAM, then the super component or Host of a family instance,
    ''' an opening's host, a divided surface's host or a rebar's host. After that come the curtain
    ''' panel text and finally an integer parameter named "HostID". Any exception ends the whole
    ''' search silently.
    ''' </summary>
    Friend Sub GetHostData()
        Try
            Dim hostCandidate As Element
            Dim parameter As Parameter = Nothing
            Dim valueString As ElementId
            Dim hostTypeName As String
            ' The HOST_ID_PARAM path is the only one that also sets HostCategoryId besides the
            ' super-component path.
            parameter = _Element.get_Parameter(BuiltInParameter.HOST_ID_PARAM)
            If Not parameter Is Nothing Then
                valueString = parameter.AsElementId
                hostCandidate = CollectorUtils.GetElement(Me._Element.Document, valueString)
                If Not hostCandidate Is Nothing Then
                    Me.HostID = CStr(hostCandidate.Id.IntegerValue)
                    Me.HostElement = hostCandidate
                    hostTypeName = String.Empty
                    Dim hostSpace As Mechanical.Space = Nothing
                    ElementInfo.GetFamilyAndTypeInfo(hostCandidate, Me.HostFamily, Me.HostType, hostTypeName, hostSpace)
                    If Not hostCandidate.Category Is Nothing Then
                        Me.HostCategoryId = hostCandidate.Category.Id.IntegerValue
                    End If
                End If
            End If
            ' The type-specific searches run only when neither HostFamily nor HostType was filled.
            If Me.HostFamily Is Nothing AndAlso Me.HostType Is Nothing Then
                Try
                    If TypeOf _Element Is FamilyInstance Then
                        Dim instance As FamilyInstance = DirectCast(_Element, FamilyInstance)
                        ' A nested family instance takes its super component as host, and this is
                        ' preferred over instance.Host.
                        If Not instance.SuperComponent Is Nothing Then
                            Dim superComponent As Element = instance.SuperComponent
                            If TypeOf superComponent Is FamilyInstance Then
                                Me.HostID = CStr(superComponent.Id.IntegerValue)
                                Me.HostElement = superComponent
                                Dim superTypeName As String = String.Empty
                                Dim hostSpace As Mechanical.Space = Nothing
                                ElementInfo.GetFamilyAndTypeInfo(superComponent, Me.HostFamily, Me.HostType, superTypeName, hostSpace)
                                If Not superComponent.Category Is Nothing Then
                                    Me.HostCategoryId = superComponent.Category.Id.IntegerValue
                                End If
                            End If
                        End If
                        ' Exit Try leaves this inner Try once the super component has supplied a
                        ' family or type, so instance.Host is not consulted.
                        If Not Me.HostFamily Is Nothing OrElse Not Me.HostType Is Nothing Then Exit Try
                        If Not instance.Host Is Nothing Then
                            Me.HostID = CStr(instance.Host.Id.IntegerValue)
                            Me.HostElement = instance.Host
                            Dim instanceHostTypeName As String = String.Empty
                            Dim hostSpace As Mechanical.Space = Nothing
                            ElementInfo.GetFamilyAndTypeInfo(instance.Host, Me.HostFamily, Me.HostType, instanceHostTypeName, hostSpace)
                        End If
                    Else
                        ' Openings, divided surfaces and rebar each have their own host source.
                        ' Any other element type gets no host here.
                        If TypeOf _Element Is Opening Then
                            Dim opening As Opening = DirectCast(_Element, Opening)
                            If opening.Host Is Nothing Then Exit Try
                            Me.HostID = CStr(opening.Host.Id.IntegerValue)
                            Me.HostElement = opening.Host
                            Dim openingHostTypeName As String = String.Empty
                            Dim hostSpace As Mechanical.Space = Nothing
                            ElementInfo.GetFamilyAndTypeInfo(opening.Host, Me.HostFamily, Me.HostType, openingHostTypeName, hostSpace)
                        Else
                            If TypeOf _Element Is DividedSurface Then
                                Dim surface As DividedSurface = DirectCast(_Element, DividedSurface)
                                If surface.Host Is Nothing Then Exit Try
                                Me.HostID = CStr(surface.Host.Id.IntegerValue)
                                Me.HostElement = surface.Host
                                Dim surfaceHostTypeName As String = String.Empty
                                Dim hostSpace As Mechanical.Space = Nothing
                                ElementInfo.GetFamilyAndTypeInfo(surface.Host, Me.HostFamily, Me.HostType, surfaceHostTypeName, hostSpace)
                            Else
                                ' The rebar host comes from RebarUtils.GetHost. A Nothing result
                                ' leaves all host fields empty.
                                If TypeOf _Element Is Autodesk.Revit.DB.Structure.Rebar Then
                                    Dim rebar As Autodesk.Revit.DB.Structure.Rebar = DirectCast(_Element, Autodesk.Revit.DB.Structure.Rebar)
                                    Dim host As Element = RebarUtils.GetHost(rebar)
                                    If Not host Is Nothing Then
                                        Me.HostID = CStr(host.Id.IntegerValue)
                                        Me.HostElement = host
                                        Dim rebarHostTypeName As String = String.Empty
                                        Dim hostSpace As Mechanical.Space = Nothing
                                        ElementInfo.GetFamilyAndTypeInfo(host, Me.HostFamily, Me.HostType, rebarHostTypeName, hostSpace)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
            ' The panel text is split on ':' and used only when exactly two parts result. For
            ' example, "Glazed : 1200" gives HostFamily "Glazed" and HostType "1200", while
            ' "A:B:C" is ignored. HostElement stays Nothing on this path.
            If Me.HostFamily Is Nothing AndAlso Me.HostType Is Nothing Then
                Try
                    parameter = _Element.get_Parameter(BuiltInParameter.CURTAIN_WALL_SYSPANEL_TEXT)
                    If Not parameter Is Nothing Then
                        Dim panelText As String = parameter.AsString
                        Dim parts As String() = panelText.Split(New Char() {":"c})
                        If parts.Length = 2 Then
                            Me.HostFamily = parts(0).Trim
                            Me.HostType = parts(1).Trim
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
            ' This last step runs only when no host element was resolved. It can set HostID even
            ' if no element with that id is found.
            If Me.HostElement Is Nothing Then
                parameter = _Element.get_Parameter("HostID")
                If Not parameter Is Nothing Then
                    ' Zero or negative ids are treated as no host.
                    Dim hostIdValue As Integer = parameter.AsInteger
                    If hostIdValue > 0 Then
                        Me.HostID = CStr(hostIdValue)
                        Dim hostById As Element = CollectorUtils.GetElement(_Element.Document, hostIdValue)
                        If Not hostById Is Nothing Then
                            Me.HostElement = hostById
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a width-by-height pair in the units returned by MyUnit.CovertFromAPI for DUT_METERS.
    ''' It reads category-specific instance parameters first, then type parameters, and finally
    ''' derives the missing side from Area. When neither dimension is found, the result is 0 by 0.
    ''' </summary>
    Public Function Size() As Drawing.SizeF
        Dim width As Double = 0
        Dim heightValue As Double = 0
        Dim classElement As Element = Me.Element
        Dim typeElement As Element = Nothing
        typeElement = ElementInfoUtils.GetObjectTypeAsElement(classElement, Nothing)
        Dim paramW As Parameter = Nothing
        Dim paramH As Parameter = Nothing
        ' Only some category ids map to width and depth parameters. One id maps only to a user
        ' height, and the remaining ids listed set nothing.
        Select Case classElement.Category.Id.IntegerValue
            Case -2000014
                paramW = classElement.get_Parameter(BuiltInParameter.FURNITURE_WIDTH)
                paramH = classElement.get_Parameter(BuiltInParameter.FURNITURE_DEPTH)
            Case -2000023
                paramW = classElement.get_Parameter(BuiltInParameter.FURNITURE_WIDTH)
                paramH = classElement.get_Parameter(BuiltInParameter.FURNITURE_DEPTH)
            Case -2000032

            Case -2000035

            Case -2000011
                paramH = classElement.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM)
        End Select
        ' The type element is consulted when either dimension parameter is missing or reads
        ' exactly 0.
        If (paramW Is Nothing OrElse paramW.AsDouble() = 0 OrElse paramH Is Nothing OrElse paramH.AsDouble() = 0) Then

            If typeElement IsNot Nothing Then

                ' Only two of the listed category ids reassign parameters from the type element.
                ' For the others, the instance values found above are kept.
                Select Case classElement.Category.Id.IntegerValue
                    Case -2000035

                    Case -2000034

                    Case -2000033

                    Case -2000013

                    Case -2000012

                    Case -2000011

                    Case -2000014
                        paramW = typeElement.get_Parameter(BuiltInParameter.FURNITURE_WIDTH)
                        paramH = typeElement.get_Parameter(BuiltInParameter.FURNITURE_DEPTH)
                    Case -2000023
                        paramW = typeElement.get_Parameter(BuiltInParameter.FURNITURE_WIDTH)
                        paramH = typeElement.get_Parameter(BuiltInParameter.FURNITURE_DEPTH)

                    Case -2000032

                End Select
            End If
        End If
        ' If only one side is known, the other is Area divided by it. For example, Area 12 with a
        ' height of 3 gives a width of 4.
        If (paramW IsNot Nothing AndAlso paramH IsNot Nothing) Then
            width = MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, paramW.AsDouble())
            heightValue = MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, paramH.AsDouble())
        ElseIf paramH IsNot Nothing Then
            heightValue = MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, paramH.AsDouble())
            width = (Me.Area / heightValue)
        ElseIf paramW IsNot Nothing Then
            width = MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, paramW.AsDouble)
            heightValue = (Me.Area / width)
        End If

        ' Values are narrowed to Single for Drawing.SizeF, so very large or very precise doubles
        ' lose digits.
        Return New Drawing.SizeF(CSng(width), CSng(heightValue))
    End Function

    ''' <summary>
    ''' Writes family, type and combined names through ByRef arguments. A value that cannot be
    ''' resolved is left as it was, and space is set only for family instances that report a Space.
    ''' </summary>
    Private Shared Sub GetFamilyAndTypeInfo(ByVal element As Element, ByRef familyName As String, ByRef typeName As String, ByRef familyTypeName As String, ByRef space As Mechanical.Space)
        If TypeOf element Is FamilyInstance Then
            Dim instance As FamilyInstance = DirectCast(element, FamilyInstance)
            ' For family instances, the family name comes from Symbol.Family and the type name
            ' from the type element. FamilyTypeName comes from ALL_MODEL_TYPE_NAME as stored in
            ' the model.
            Dim typeObject As Element = ElementInfoUtils.GetObjectTypeAsElement(instance, Nothing)
            familyName = instance.Symbol.Family.Name
            typeName = typeObject.Name
            Dim parameter As Parameter = typeObject.get_Parameter(BuiltInParameter.ALL_MODEL_TYPE_NAME)
            If Not (parameter Is Nothing) Then
                familyTypeName = parameter.AsString
            End If
            ' Reading instance.Space can throw, so the exception is swallowed and the space
            ' argument keeps its incoming value.
            Try
                If Not instance.Space Is Nothing Then
                    space = instance.Space
                End If
            Catch exception As Exception
            End Try
            Return
        End If
        ' Non-instances resolve their type through ELEM_TYPE_PARAM and read the family and type
        ' names from parameters on that type element.
        Dim typeParameter As Parameter = element.get_Parameter(BuiltInParameter.ELEM_TYPE_PARAM)
        If Not typeParameter Is Nothing Then
            Dim typeId As ElementId = typeParameter.AsElementId
            Dim typeElement As Element = CollectorUtils.GetElement(element.Document, typeId)
            If Not typeElement Is Nothing Then
                Dim nameParameter As Parameter = typeElement.get_Parameter(BuiltInParameter.SYMBOL_FAMILY_NAME_PARAM)
                If Not nameParameter Is Nothing Then
                    familyName = nameParameter.AsString
                End If
                nameParameter = typeElement.get_Parameter(BuiltInParameter.SYMBOL_NAME_PARAM)
                If Not (nameParameter Is Nothing) Then
                    typeName = nameParameter.AsString
                End If
                ' The combined "Family : Type" form is written only when both parts are non-empty.
                ' For example, "Basic Wall" and "Generic 200" become "Basic Wall : Generic 200".
                If ((Not String.IsNullOrEmpty(typeName) AndAlso Not String.IsNullOrEmpty(familyName))) Then
                    familyTypeName = String.Concat(New String() {familyName, " : ", typeName})
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Area for Rooms and Spaces
    ''' </summary>
    ''' <param name="element"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateArea(ByVal element As Element) As Double
        ' Doors and windows get width times height from RoomWalls.GetWidthAndHeight. Other
        ' elements try, in order, a positive HOST_AREA_COMPUTED, ROOM_AREA, AREA_COMPUTED,
        ' instance width times depth, RBS_CURVE_SURFACE_AREA, and then type width times depth. The
        ' first source present wins, and 0 is returned when none is found.
        Dim typeElement As Element = ElementInfoUtils.GetObjectTypeAsElement(element, Nothing)
        Dim parameter As Parameter
        Dim result As Double = 0
        ' The door and window test needs both a FamilyInstance and a category. A door that is not
        ' a FamilyInstance falls through to the parameter chain.
        If TypeOf element Is FamilyInstance AndAlso Not element.Category Is Nothing AndAlso (element.Category.Id.IntegerValue = BuiltInCategory.OST_Doors Or element.Category.Id.IntegerValue = BuiltInCategory.OST_Windows) Then
            Dim openingArea As Double
            Dim instance As FamilyInstance = DirectCast(element, FamilyInstance)
            Dim openingHeight As Double
            Dim openingWidth As Double = 0
            openingHeight = 0
            RoomWalls.GetWidthAndHeight(instance, openingWidth, openingHeight)
            ' The product is formed before conversion and converted as an area. For example, a
            ' width of 0.8 and a height of 2.1 give 1.68 before the square-meter conversion.
            openingArea = openingWidth * openingHeight
            result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, openingArea)

        Else
            parameter = element.get_Parameter(BuiltInParameter.HOST_AREA_COMPUTED)
            ' A zero HOST_AREA_COMPUTED is skipped so that ROOM_AREA or a later source can supply
            ' the value.
            If Not parameter Is Nothing AndAlso MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, parameter.AsDouble) > 0 Then
                result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, parameter.AsDouble)
            Else
                parameter = element.get_Parameter(BuiltInParameter.ROOM_AREA)
                If Not parameter Is Nothing Then
                    result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, parameter.AsDouble)
                Else
                    parameter = element.get_Parameter(BuiltInParameter.AREA_COMPUTED)
                    If Not parameter Is Nothing Then
                        result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, parameter.AsDouble)
                    Else
                        ' Width and depth are each converted for DUT_METERS and then multiplied.
                        ' For example, 2 and 1 give an area of 2.
                        Dim lengthParameter As Parameter = element.get_Parameter(BuiltInParameter.FURNITURE_WIDTH)
                        Dim depthParameter As Parameter = element.get_Parameter(BuiltInParameter.FURNITURE_DEPTH)
                        If (Not lengthParameter Is Nothing AndAlso Not depthParameter Is Nothing) Then
                            result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, lengthParameter.AsDouble) * MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, depthParameter.AsDouble)
                        Else
                            ' The curve surface area is tried only after the instance width and
                            ' depth pair was not found.
                            parameter = element.get_Parameter(BuiltInParameter.RBS_CURVE_SURFACE_AREA)
                            If Not parameter Is Nothing Then
                                result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, parameter.AsDouble)
                            ElseIf typeElement IsNot Nothing Then
                                lengthParameter = typeElement.get_Parameter(BuiltInParameter.FURNITURE_WIDTH)
                                depthParameter = typeElement.get_Parameter(BuiltInParameter.FURNITURE_DEPTH)
                                If (Not lengthParameter Is Nothing AndAlso Not depthParameter Is Nothing) Then
                                    result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, lengthParameter.AsDouble) * MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, depthParameter.AsDouble)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Uses the same order as CalculateArea, minus the door and window branch and the curve surface
    ''' area. A HOST_AREA_COMPUTED of 0 is taken as it is and ends the search.
    ''' </summary>
    Public Shared Function CalculateLevelSectionWallArea(ByVal element As Element) As Double
        Dim typeElement As Element = ElementInfoUtils.GetObjectTypeAsElement(element, Nothing)
        Dim parameter As Parameter
        Dim result As Double = 0
        ' Because existence alone decides here, a host element whose computed area is 0 returns 0
        ' instead of trying ROOM_AREA.
        parameter = element.get_Parameter(BuiltInParameter.HOST_AREA_COMPUTED)
        If Not parameter Is Nothing Then
            result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, parameter.AsDouble)
        Else
            parameter = element.get_Parameter(BuiltInParameter.ROOM_AREA)
            If Not parameter Is Nothing Then
                result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, parameter.AsDouble)
            Else
                parameter = element.get_Parameter(BuiltInParameter.AREA_COMPUTED)
                If Not parameter Is Nothing Then
                    result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_SQUARE_METERS, parameter.AsDouble)
                Else
                    Dim lengthParameter As Parameter = element.get_Parameter(BuiltInParameter.FURNITURE_WIDTH)
                    Dim depthParameter As Parameter = element.get_Parameter(BuiltInParameter.FURNITURE_DEPTH)
                    If (Not lengthParameter Is Nothing AndAlso Not depthParameter Is Nothing) Then
                        result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, lengthParameter.AsDouble) * MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, depthParameter.AsDouble)
                    ElseIf typeElement IsNot Nothing Then
                        lengthParameter = typeElement.get_Parameter(BuiltInParameter.FURNITURE_WIDTH)
                        depthParameter = typeElement.get_Parameter(BuiltInParameter.FURNITURE_DEPTH)
                        If (Not lengthParameter Is Nothing AndAlso Not depthParameter Is Nothing) Then
                            result = MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, lengthParameter.AsDouble) * MyUnit.CovertFromAPI(DisplayUnitType.DUT_METERS, depthParameter.AsDouble)
                        End If
                    End If
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Fills the instance table and the type table by parameter name, each only when it is empty.
    ''' Elements without a type element leave TypeParameters empty.
    ''' </summary>
    Public Sub CollecParameters()
        If (Me.Element Is Nothing) Then Return

        If _parameters Is Nothing OrElse _parameters.Count = 0 Then
            For Each para As Parameter In ParameterUtils.ParametersSet(Element)
                Try
                    ' Duplicate names keep the first parameter, and a parameter whose definition
                    ' cannot be read is skipped by the Catch.
                    If Not _parameters.ContainsKey(para.Definition.Name) Then _parameters.Add(para.Definition.Name, para)
                Catch ex As Exception

                End Try
            Next
        End If
        ' The type table is filled only when the element has a type element. Otherwise it stays
        ' empty, and TypeParameters calls this method again on each access.
        If _typeParameters Is Nothing OrElse _typeParameters.Count = 0 Then
            Dim typObject As Element = ElementInfoUtils.GetObjectTypeAsElement(Element, Nothing)
            If typObject IsNot Nothing Then
                For Each para As Parameter In ParameterUtils.ParametersSet(typObject)
                    Try
                        ' A duplicate name makes Hashtable.Add throw, and the Catch drops it, so
                        ' the first parameter with that name stays.
                        _typeParameters.Add(para.Definition.Name, para)
                    Catch ex As Exception

                    End Try
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds one row per ElementInfo. Empty or Nothing strings become DBNull, so filters and sorts
    ''' see missing values as nulls rather than empty text. FamilyTypeName is written to the "Name"
    ''' column.
    ''' </summary>
    Public Shared Function ElementInfoList2DataTable(ByVal elements As IEnumerable(Of ElementInfo)) As DataTable
        Dim dt As New DataTable("Elements")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Columns.Add("Department")
        dt.Columns.Add("RoomNumber")
        dt.Columns.Add("RoomName")
        dt.Columns.Add("Level")
        dt.Columns.Add("SpaceNumber")
        dt.Columns.Add("SpaceName")
        dt.Columns.Add("Phase")
        dt.Columns.Add("Category")
        dt.Columns.Add("Family")
        dt.Columns.Add("Type")
        dt.Columns.Add("ZoneName")
        dt.Columns.Add("Functionality")
        dt.Columns.Add("Mark")
        dt.Columns.Add("SystemType")
        dt.Columns.Add("SystemName")
        dt.Columns.Add("LevelSection")
        dt.Columns.Add("HostID")
        dt.Columns.Add("HostMark")
        dt.Columns.Add("HostType")
        dt.Columns.Add("HostFamily")
        dt.Columns.Add("Document")
        dt.Columns.Add("BID_Keynote")
        dt.Columns.Add("BID_Phase")
        dt.Columns.Add("Element", GetType(Element))

        Dim elInf As ElementInfo
        Dim row As DataRow
        For Each elInf In elements
            With elInf
                row = dt.NewRow()
                row("Category") = IIf(String.IsNullOrEmpty(.Category), DBNull.Value, .Category)
                row("Department") = IIf(String.IsNullOrEmpty(.Department), DBNull.Value, .Department)
                row("Family") = IIf(String.IsNullOrEmpty(.Family), DBNull.Value, .Family)
                ' CStr of an Integer is never empty, so Id is always written, including 0 for
                ' objects built without full initialization.
                row("Id") = IIf(String.IsNullOrEmpty(CStr(.Id)), DBNull.Value, .Id)
                row("Level") = IIf(String.IsNullOrEmpty(.Level), DBNull.Value, .Level)
                row("Name") = IIf(String.IsNullOrEmpty(.FamilyTypeName), DBNull.Value, .FamilyTypeName)
                row("Phase") = IIf(String.IsNullOrEmpty(.Phase), DBNull.Value, .Phase)
                row("RoomName") = IIf(String.IsNullOrEmpty(.RoomName), DBNull.Value, .RoomName)
                row("RoomNumber") = IIf(String.IsNullOrEmpty(.RoomNumber), DBNull.Value, .RoomNumber)
                row("SpaceName") = IIf(String.IsNullOrEmpty(.SpaceName), DBNull.Value, .SpaceName)
                row("SpaceNumber") = IIf(String.IsNullOrEmpty(.SpaceNumber), DBNull.Value, .SpaceNumber)
                row("Type") = IIf(String.IsNullOrEmpty(.Type), DBNull.Value, .Type)
                row("ZoneName") = IIf(String.IsNullOrEmpty(.ZoneName), DBNull.Value, .ZoneName)
                row("Functionality") = IIf(String.IsNullOrEmpty(.Functionality), DBNull.Value, .Functionality)
                row("Mark") = IIf(String.IsNullOrEmpty(.Mark), DBNull.Value, .Mark)
                row("SystemType") = IIf(String.IsNullOrEmpty(.SystemType), DBNull.Value, .SystemType)
                row("SystemName") = IIf(String.IsNullOrEmpty(.SystemName), DBNull.Value, .SystemName)
                row("LevelSection") = IIf(String.IsNullOrEmpty(.LevelSection), DBNull.Value, .LevelSection)
                row("HostID") = IIf(String.IsNullOrEmpty(.HostID), DBNull.Value, .HostID)
                row("HostMark") = IIf(String.IsNullOrEmpty(.HostMark), DBNull.Value, .HostMark)
                row("HostType") = IIf(String.IsNullOrEmpty(.HostType), DBNull.Value, .HostType)
                row("HostFamily") = IIf(String.IsNullOrEmpty(.HostFamily), DBNull.Value, .HostFamily)
                row("Document") = IIf(String.IsNullOrEmpty(.Document), DBNull.Value, .Document)
                ' Stores the live element reference, so the table holds on to the model object and
                ' can reach it from a row.
                row("Element") = .Element
                dt.Rows.Add(row)
            End With
        Next
        Return dt
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The Element, Room, Space, host and both Hashtables are
    ''' shared with the original, not duplicated.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Prefers the duct system type parameter and uses the piping one only when the duct parameter
    ''' is absent. The result is the name of the system type element.
    ''' </summary>
    Private Sub SetSystemType()
        Try
            Dim value As Object
            Dim systemTypeId As ElementId
            Dim systemTypeElement As Element
            Dim systemTypeParameter As Parameter = _Element.get_Parameter(BuiltInParameter.RBS_DUCT_SYSTEM_TYPE_PARAM)
            If systemTypeParameter Is Nothing Then systemTypeParameter = _Element.get_Parameter(BuiltInParameter.RBS_PIPING_SYSTEM_TYPE_PARAM)
            If Not systemTypeParameter Is Nothing Then value = systemTypeParameter.AsElementId
            ' The system type is resolved only when the duct or piping system type parameter
            ' yields an ElementId; otherwise SystemType stays Nothing.
            If Not value Is Nothing AndAlso TypeOf value Is ElementId Then
                systemTypeId = CType(value, ElementId)
                systemTypeElement = CollectorUtils.GetElement(Me._Element.Document, systemTypeId)
                If Not systemTypeElement Is Nothing Then
                    Me.SystemType = systemTypeElement.Name
                End If
            End If
        Catch exception0 As Exception
        End Try
    End Sub

End Class
