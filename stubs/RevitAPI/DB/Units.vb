' Stand-in for the Revit API's unit types before 2022 (UnitType, DisplayUnitType, DisplayUnit,
' FormatOptions, Units, UnitUtils, UnitFormatUtils) and for LabelUtils (Revit API, not available
' here). Internal units are Revit's: feet, square feet, cubic feet, radians, feet per second.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Public Enum UnitType
        UT_Undefined = -2
        UT_Custom = -1
        UT_Length = 0
        UT_Area = 1
        UT_Volume = 2
        UT_Angle = 3
        UT_Number = 4
        UT_HVAC_Velocity = 14
        UT_HVAC_DuctSize = 16
        UT_PipeSize = 43
    End Enum

    Public Enum DisplayUnitType
        DUT_UNDEFINED = -2
        DUT_METERS = 0
        DUT_CENTIMETERS = 1
        DUT_MILLIMETERS = 2
        DUT_DECIMAL_FEET = 3
        DUT_FEET_FRACTIONAL_INCHES = 4
        DUT_FRACTIONAL_INCHES = 5
        DUT_DECIMAL_INCHES = 6
        DUT_SQUARE_FEET = 11
        DUT_SQUARE_METERS = 12
        DUT_CUBIC_FEET = 13
        DUT_CUBIC_METERS = 14
        DUT_DECIMAL_DEGREES = 15
        DUT_GENERAL = 17
        DUT_FEET_PER_MINUTE = 60
        DUT_METERS_PER_SECOND = 61
    End Enum

    Public Enum DisplayUnit
        IMPERIAL = 0
        METRIC = 1
    End Enum

    Public Enum ParameterType
        Invalid = 0
        Text = 1
        [Integer] = 2
        Number = 3
        Length = 4
        Area = 5
        Volume = 6
        Angle = 7
        Material = 9
        YesNo = 10
        FamilyType = 17
        HVACPower = 110
    End Enum

    Public Enum BuiltInParameterGroup
        INVALID = -1
        PG_CONSTRAINTS = -5000119
        PG_ADSK_MODEL_PROPERTIES = -5000165
        PG_DATA = -5000175
    End Enum

    Public Class FormatOptions
        Private _accuracy As Double

        Friend Sub New(displayUnits As DisplayUnitType, accuracy As Double)
            Me.DisplayUnits = displayUnits
            _accuracy = accuracy
        End Sub

        Public Property DisplayUnits As DisplayUnitType

        Public Property Accuracy As Double
            Get
                Return _accuracy
            End Get
            Set(value As Double)
                If value <= 0 Then Throw New Autodesk.Revit.Exceptions.ArgumentOutOfRangeException("accuracy")
                _accuracy = value
            End Set
        End Property
    End Class

    ''' <summary>The project's units: one FormatOptions per unit type, from the model file or the unit system's default.</summary>
    Public Class Units
        Private ReadOnly _system As DisplayUnit
        Private ReadOnly _options As New Dictionary(Of UnitType, FormatOptions)

        Friend Sub New(system As DisplayUnit, records As IEnumerable(Of UnitRecord))
            _system = system
            For Each r In records
                _options(r.UnitType) = New FormatOptions(r.DisplayUnits, r.Accuracy)
            Next
        End Sub

        Public Function GetFormatOptions(unitType As UnitType) As FormatOptions
            Dim found As FormatOptions = Nothing
            If Not _options.TryGetValue(unitType, found) Then
                found = New FormatOptions(UnitUtils.DefaultDisplayUnits(unitType, _system), 0.01)
                _options(unitType) = found
            End If
            Return found
        End Function
    End Class

    Public NotInheritable Class UnitUtils

        Private Sub New()
        End Sub

        ''' <summary>How many display units make one internal unit.</summary>
        Private Shared Function Factor(displayUnit As DisplayUnitType) As Double
            Select Case displayUnit
                Case DisplayUnitType.DUT_METERS : Return 0.3048
                Case DisplayUnitType.DUT_CENTIMETERS : Return 30.48
                Case DisplayUnitType.DUT_MILLIMETERS : Return 304.8
                Case DisplayUnitType.DUT_DECIMAL_FEET, DisplayUnitType.DUT_FEET_FRACTIONAL_INCHES : Return 1
                Case DisplayUnitType.DUT_FRACTIONAL_INCHES, DisplayUnitType.DUT_DECIMAL_INCHES : Return 12
                Case DisplayUnitType.DUT_SQUARE_FEET, DisplayUnitType.DUT_CUBIC_FEET, DisplayUnitType.DUT_GENERAL : Return 1
                Case DisplayUnitType.DUT_SQUARE_METERS : Return 0.3048 * 0.3048
                Case DisplayUnitType.DUT_CUBIC_METERS : Return 0.3048 * 0.3048 * 0.3048
                Case DisplayUnitType.DUT_DECIMAL_DEGREES : Return 180 / Math.PI
                Case DisplayUnitType.DUT_METERS_PER_SECOND : Return 0.3048
                Case DisplayUnitType.DUT_FEET_PER_MINUTE : Return 60
            End Select
            Throw New Autodesk.Revit.Exceptions.ArgumentException("The display unit is not valid for conversion.")
        End Function

        Public Shared Function ConvertFromInternalUnits(value As Double, displayUnit As DisplayUnitType) As Double
            Return value * Factor(displayUnit)
        End Function

        Public Shared Function ConvertToInternalUnits(value As Double, displayUnit As DisplayUnitType) As Double
            Return value / Factor(displayUnit)
        End Function

        Friend Shared Function DefaultDisplayUnits(unitType As UnitType, system As DisplayUnit) As DisplayUnitType
            Dim metric = system = DisplayUnit.METRIC
            Select Case unitType
                Case UnitType.UT_Length, UnitType.UT_HVAC_DuctSize, UnitType.UT_PipeSize
                    If unitType = UnitType.UT_Length Then Return If(metric, DisplayUnitType.DUT_MILLIMETERS, DisplayUnitType.DUT_FEET_FRACTIONAL_INCHES)
                    Return If(metric, DisplayUnitType.DUT_MILLIMETERS, DisplayUnitType.DUT_FRACTIONAL_INCHES)
                Case UnitType.UT_Area : Return If(metric, DisplayUnitType.DUT_SQUARE_METERS, DisplayUnitType.DUT_SQUARE_FEET)
                Case UnitType.UT_Volume : Return If(metric, DisplayUnitType.DUT_CUBIC_METERS, DisplayUnitType.DUT_CUBIC_FEET)
                Case UnitType.UT_Angle : Return DisplayUnitType.DUT_DECIMAL_DEGREES
                Case UnitType.UT_Number : Return DisplayUnitType.DUT_GENERAL
                Case UnitType.UT_HVAC_Velocity : Return If(metric, DisplayUnitType.DUT_METERS_PER_SECOND, DisplayUnitType.DUT_FEET_PER_MINUTE)
            End Select
            Return DisplayUnitType.DUT_UNDEFINED
        End Function

        Friend Shared Function Symbol(displayUnit As DisplayUnitType) As String
            Select Case displayUnit
                Case DisplayUnitType.DUT_SQUARE_METERS : Return " m" & ChrW(&HB2)
                Case DisplayUnitType.DUT_SQUARE_FEET : Return " SF"
                Case DisplayUnitType.DUT_CUBIC_METERS : Return " m" & ChrW(&HB3)
                Case DisplayUnitType.DUT_CUBIC_FEET : Return " CF"
                Case DisplayUnitType.DUT_DECIMAL_DEGREES : Return ChrW(&HB0)
                Case DisplayUnitType.DUT_METERS_PER_SECOND : Return " m/s"
                Case DisplayUnitType.DUT_FEET_PER_MINUTE : Return " FPM"
                Case DisplayUnitType.DUT_FRACTIONAL_INCHES, DisplayUnitType.DUT_DECIMAL_INCHES : Return """"
            End Select
            Return ""
        End Function
    End Class

    Public NotInheritable Class UnitFormatUtils

        Private Sub New()
        End Sub

        ''' <summary>The value (internal units) in the project's display unit, rounded to its accuracy, with the unit's symbol.</summary>
        Public Shared Function Format(units As Units, unitType As UnitType, value As Double, maxAccuracy As Boolean, forEditing As Boolean) As String
            If unitType = UnitType.UT_Undefined OrElse unitType = UnitType.UT_Custom Then Return value.ToString(CultureInfo.CurrentCulture)
            Dim options = units.GetFormatOptions(unitType)
            Dim shown = UnitUtils.ConvertFromInternalUnits(value, options.DisplayUnits)
            Dim decimals = Math.Max(0, CInt(Math.Ceiling(-Math.Log10(options.Accuracy) - 0.000001)))
            ' With maxAccuracy this stub only skips rounding to the accuracy step, and the text
            ' still gets the accuracy's number of decimals. With accuracy 0.01, a shown value of
            ' 1.23456 prints "1.23" either way. Revit instead formats at the display unit's
            ' maximum precision and ignores the accuracy.
            If Not maxAccuracy Then shown = Math.Round(shown / options.Accuracy) * options.Accuracy
            ' Every display unit comes out here as a plain decimal. Feet-fractional-inches shows
            ' as decimal feet with no mark, and fractional inches as decimal inches. Revit writes
            ' these as feet and inches with fractions, such as 5' - 6 1/2".
            Dim text = shown.ToString("F" & decimals.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
            If forEditing Then Return text
            Return text & UnitUtils.Symbol(options.DisplayUnits)
        End Function

        ''' <summary>Reads a number typed in the project's display unit (its symbol may follow) into internal units.</summary>
        Public Shared Function TryParse(units As Units, unitType As UnitType, stringToParse As String, <Out> ByRef value As Double) As Boolean
            value = 0
            If stringToParse Is Nothing Then Return False
            Dim text = stringToParse.Trim()
            Dim displayUnits = DisplayUnitType.DUT_UNDEFINED
            If unitType <> UnitType.UT_Undefined AndAlso unitType <> UnitType.UT_Custom Then
                displayUnits = units.GetFormatOptions(unitType).DisplayUnits
                Dim symbol = UnitUtils.Symbol(displayUnits).Trim()
                If symbol <> "" AndAlso text.EndsWith(symbol) Then text = text.Substring(0, text.Length - symbol.Length).Trim()
            End If
            Dim number As Double
            ' Only a plain number is read here, with or without the display unit's own symbol.
            ' Revit's TryParse also reads feet-and-inches text such as 5' 6".
            If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, number) AndAlso
               Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return False
            value = If(displayUnits = DisplayUnitType.DUT_UNDEFINED, number, UnitUtils.ConvertToInternalUnits(number, displayUnits))
            Return True
        End Function
    End Class

    Public NotInheritable Class LabelUtils

        Private Sub New()
        End Sub

        Private Shared ReadOnly ParameterLabels As New Dictionary(Of BuiltInParameter, String) From {
            {BuiltInParameter.WALL_USER_HEIGHT_PARAM, "Unconnected Height"}, {BuiltInParameter.WALL_ATTR_WIDTH_PARAM, "Width"},
            {BuiltInParameter.ALL_MODEL_MARK, "Mark"}, {BuiltInParameter.ALL_MODEL_COST, "Cost"},
            {BuiltInParameter.GENERIC_HEIGHT, "Height"}, {BuiltInParameter.GENERIC_WIDTH, "Width"}, {BuiltInParameter.FURNITURE_DEPTH, "Depth"},
            {BuiltInParameter.FAMILY_LINE_LENGTH_PARAM, "Length"}, {BuiltInParameter.FAMILY_WPB_DEFAULT_ELEVATION, "Default Elevation"},
            {BuiltInParameter.INSTANCE_ELEVATION_PARAM, "Elevation from Level"}, {BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM, "Sill Height"},
            {BuiltInParameter.INSTANCE_FREE_HOST_OFFSET_PARAM, "Offset from Host"}, {BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM, "Schedule Level"},
            {BuiltInParameter.INSTANCE_MOVES_WITH_NEARBY_PARAM, "Moves With Nearby Elements"}, {BuiltInParameter.INSTANCE_MOVES_WITH_GRID_PARAM, "Moves With Grids"},
            {BuiltInParameter.INSTANCE_LENGTH_PARAM, "Length"}, {BuiltInParameter.INSTANCE_WIDTH_PARAM, "Width"}, {BuiltInParameter.INSTANCE_HEIGHT_PARAM, "Height"},
            {BuiltInParameter.ALL_MODEL_TYPE_MARK, "Type Mark"}, {BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE, "Cross-Section Rotation"},
            {BuiltInParameter.ROOF_LEVEL_OFFSET_PARAM, "Base Offset From Level"}, {BuiltInParameter.ACTUAL_MAX_RIDGE_HEIGHT_PARAM, "Maximum Ridge Height"},
            {BuiltInParameter.SYMBOL_NAME_PARAM, "Type Name"}, {BuiltInParameter.SYMBOL_FAMILY_NAME_PARAM, "Family Name"},
            {BuiltInParameter.SYMBOL_FAMILY_AND_TYPE_NAMES_PARAM, "Family and Type"}, {BuiltInParameter.ELEM_TYPE_PARAM, "Type"},
            {BuiltInParameter.ELEM_FAMILY_PARAM, "Family"}, {BuiltInParameter.SCHEDULE_LEVEL_PARAM, "Level"},
            {BuiltInParameter.FAMILY_HOSTING_BEHAVIOR, "Host"}, {BuiltInParameter.FAMILY_TYPE_IS_SKYLIGHT, "Skylight"},
            {BuiltInParameter.DATUM_TEXT, "Name"}, {BuiltInParameter.ROOM_NAME, "Name"}, {BuiltInParameter.ROOM_NUMBER, "Number"},
            {BuiltInParameter.ROOM_AREA, "Area"}, {BuiltInParameter.ROOM_DEPARTMENT, "Department"}, {BuiltInParameter.ROOM_PERIMETER, "Perimeter"},
            {BuiltInParameter.ROOM_HEIGHT, "Unbounded Height"}, {BuiltInParameter.LEGEND_COMPONENT, "Component Type"},
            {BuiltInParameter.LEGEND_COMPONENT_VIEW, "View Direction"}, {BuiltInParameter.ALL_MODEL_DESCRIPTION, "Description"},
            {BuiltInParameter.CURTAIN_WALL_SYSPANEL_TEXT, "Panel"}, {BuiltInParameter.PHASE_CREATED, "Phase Created"},
            {BuiltInParameter.ROOM_PHASE_ID, "Phase"}, {BuiltInParameter.AREA_COMPUTED, "Area"},
            {BuiltInParameter.HOST_PERIMETER_COMPUTED, "Perimeter"}, {BuiltInParameter.HOST_AREA_COMPUTED, "Area"},
            {BuiltInParameter.HOST_ID_PARAM, "Host Id"}, {BuiltInParameter.IFC_GUID, "IfcGUID"},
            {BuiltInParameter.RBS_CURVE_WIDTH_PARAM, "Width"}, {BuiltInParameter.RBS_CURVE_HEIGHT_PARAM, "Height"},
            {BuiltInParameter.RBS_CURVE_DIAMETER_PARAM, "Diameter"}, {BuiltInParameter.RBS_CURVE_SURFACE_AREA, "Area"},
            {BuiltInParameter.MECH_ZONE_NAME, "Zone"}, {BuiltInParameter.SPACE_ASSOC_ZONE_NAME, "Zone Name"},
            {BuiltInParameter.SPACE_ASSOC_ROOM_NAME, "Room Name"}, {BuiltInParameter.SPACE_ASSOC_ROOM_NUMBER, "Room Number"},
            {BuiltInParameter.RBS_CABLETRAY_HEIGHT_PARAM, "Height"}, {BuiltInParameter.RBS_CABLETRAY_WIDTH_PARAM, "Width"},
            {BuiltInParameter.RBS_PIPE_SLOPE, "Slope"}, {BuiltInParameter.RBS_PIPE_DIAMETER_PARAM, "Diameter"},
            {BuiltInParameter.RBS_SYSTEM_NAME_PARAM, "System Name"}, {BuiltInParameter.RBS_SYSTEM_CLASSIFICATION_PARAM, "System Classification"},
            {BuiltInParameter.RBS_ELEC_FIXTURE_MOUNTING_HEIGHT, "Mounting Height"}, {BuiltInParameter.RBS_DUCT_SHEET_THICKNESS, "Sheet Thickness"},
            {BuiltInParameter.RBS_REFERENCE_INSULATION_THICKNESS, "Insulation Thickness"}}

        Public Shared Function GetLabelFor(builtInParameter As BuiltInParameter) As String
            Dim label As String = Nothing
            ' Only the built-in parameters in this table get a label here, in fixed English, and
            ' any other throws. Revit gives a label for every valid built-in parameter, in the
            ' language of its user interface.
            If ParameterLabels.TryGetValue(builtInParameter, label) Then Return label
            Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The built-in parameter has no label.")
        End Function

        Public Shared Function GetLabelFor(parameterGroup As BuiltInParameterGroup) As String
            Select Case parameterGroup
                Case BuiltInParameterGroup.PG_CONSTRAINTS : Return "Constraints"
                Case BuiltInParameterGroup.PG_DATA : Return "Data"
                Case BuiltInParameterGroup.PG_ADSK_MODEL_PROPERTIES : Return "Model Properties"
                Case BuiltInParameterGroup.INVALID : Return "Other"
            End Select
            ' Only four groups have labels here and any other throws. Revit labels every valid
            ' parameter group.
            Throw New Autodesk.Revit.Exceptions.ArgumentOutOfRangeException("parameterGroup")
        End Function
    End Class

End Namespace
