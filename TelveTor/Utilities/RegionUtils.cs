using System.Globalization;

namespace TelveTor.Utilities
{
    public static class RegionUtils
    {
        /// <summary>
        /// The two-letter code of the current region (e.g. "US"), or defaultName when the system
        /// reports no region.
        /// </summary>
        public static string GetRegionName(string defaultName)
        {
            try
            {
                string name = RegionInfo.CurrentRegion.TwoLetterISORegionName;
                if (!string.IsNullOrEmpty(name) && name != "IV")
                    return name;
            }
            catch
            {
            }
            return defaultName;
        }
    }
}
