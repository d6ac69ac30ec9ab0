using System.Configuration;

namespace ZenneNia.Extentions.Properties
{
    /// <summary>
    /// The add-in's user settings: the captions of the BID tree's nodes whose children get the heat
    /// gain commands (GroupByPhase) and set the selected spaces' zone (SetZone).
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static readonly Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("Phase")]
        public string GroupByPhase
        {
            get { return (string)this["GroupByPhase"]; }
            set { this["GroupByPhase"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("Zone Name")]
        public string SetZone
        {
            get { return (string)this["SetZone"]; }
            set { this["SetZone"] = value; }
        }
    }
}
