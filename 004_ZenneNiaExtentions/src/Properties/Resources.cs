using Tallenex.Mui;

namespace ZenneNia.Extentions.Properties
{
    /// <summary>The add-in's resource table (named by the alias R in ElementInfoControlerModify2): its texts are the localised entries of their names.</summary>
    internal static class Resources
    {
        internal static string SetMaxHeatGainPerSqFt
        {
            get { return Localization.GetString("SetMaxHeatGainPerSqFt"); }
        }

        internal static string SetMinHeatGainPerSqFt
        {
            get { return Localization.GetString("SetMinHeatGainPerSqFt"); }
        }

        internal static string SetMaxHeatGainPerCfm
        {
            get { return Localization.GetString("SetMaxHeatGainPerCfm"); }
        }

        internal static string SetMinHeatGainPerCfm
        {
            get { return Localization.GetString("SetMinHeatGainPerCfm"); }
        }
    }
}
