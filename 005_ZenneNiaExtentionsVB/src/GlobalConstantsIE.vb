' Holds the names, file names and switches shared by the extension code. Most are compile-time
' string constants for parameter names, rule-parameter names and configuration file names. The
' Friend Shared fields are mutable, so any code in the assembly can change them at run time and
' every reader sees the change. SmartHangersRulesOrder gives a fixed order of rule-parameter
' names, several of which repeat the string values of constants declared further down.
#Region " Namespaces "

Imports ZenneNia.Extentions.Utilities

#End Region

Public Class GlobalConstantsIE

#Region " Global Constant Declarations "

    Friend Const RulesConfigurationChangesVersion = "1.1"

    Friend Const RulesConfigurationFileName = "_RulesConfiguration.xml"
    Friend Const RulesConfigurationChangesFileName = "_RulesConfigurationChanges.xml"

    '#--- MyOptions 
    Friend Shared ShowAdditionalParameters As Boolean = True

    '—--------- RuleParameterNames
    Friend Shared IsSmartHangers As Boolean = True

    ''' <summary>
    ''' The order of entries is the order the list holds. The last five strings equal the values of
    ''' the *_RuleParameterName constants below, so renaming one of those constants means changing
    ''' the matching string here too.
    ''' </summary>
    Friend Shared SmartHangersRulesOrder As New List(Of String) From { _
                                "LayoutRule", _
                                "LayoutRuleValue", _
                                "Justification", _
                                "SEExtension", _
                                "SEExtensionOption", _
                                "Offset", _
                                "ConnectionType", _
                                "ConnectionDirection", _
                                "Connect2Category", _
                                "IntersectionCategory", _
                                "IntersectionFamilyType" _
                    }

    '—--------- Elements Parameters 
    Friend Const ElementGroupingRoomNumber = "RoomNumber"
    Friend Const RoomPowerParameterName = "Design Heating Load"
    Friend Const ElementTypePowerParameterName = "Power"

    Friend Const HostID = "HostID"
    Friend Const BeamDetailType = "Beam Detail Type"
    Friend Const H3 = "H3"
    Friend Const ColumnDetailType = "Column Detail Type"
    Friend Const DistanceTo_ParameterName = "Distance To"
    Friend Const ConnectionRotation_ParameterName = "Connection Rotation"

    ''' <summary>
    ''' This is the only Public member; the rest are Friend and stay inside the assembly.
    ''' </summary>
    Public Const ConnectionType_RuleParameterName = "ConnectionType"
    ''' <summary>
    ''' "V" and "H" are the two connection-type values named here.
    ''' </summary>
    Friend Const ConnectionType_V_RuleParameterName = "V"
    Friend Const ConnectionType_H_RuleParameterName = "H"

    Friend Const ConnectionDirection_RuleParameterName = "ConnectionDirection"
    Friend Const Connect2Category_RuleParameterName = "Connect2Category"

    Friend Const IntersectionCategory_RuleParameterName = "IntersectionCategory"
    Friend Const IntersectionFamilyType_RuleParameterName = "IntersectionFamilyType"

    Friend Const IntersectionMaxDistance_RuleParameterName = "IntersectionMaxDistance"

    Friend Const AllowVerticalElementsInHorizontalFaceInsert = True

    Friend Const AllowVerticalElementsInSplit = True

    Friend Const Rule_FieldName = "Rule"

#End Region

End Class
