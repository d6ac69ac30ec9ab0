/*
 * Field editor kinds numbered 1 to 4, with Undefined at 0 as the default.
 */
namespace ZenneNia.Extentions.Common.Serializations.RuleParameters
{
    public enum RuleParameterConfigurationFieldType
    {
        Text = 1,
        ComboBox = 2,
        Boolean = 3,
        ComboBoxCell = 4,
        Undefined = 0
    }
}
