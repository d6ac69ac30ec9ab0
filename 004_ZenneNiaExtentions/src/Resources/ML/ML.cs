/*
 * Names the add-in's localised texts. Each constant below is a key made of its table's class name,
 * a dot and the member name, and GetString hands a key to the Localization class of Tallenex.Mui
 * for its text. A constant's value has to match the resource entry's name exactly for the lookup
 * to find it, so renaming an entry means changing the constant's string, not its identifier.
 */
using Tallenex.Mui;

namespace ZenneNia.Extentions.Resources.ML
{
    /// <summary>
    /// The add-in's localised texts. The tables below name the keys; their texts are entries of the
    /// Tallenex.Mui resource table, and a key with no entry is shown as the key itself.
    /// </summary>
    public static class ML
    {
        /// <summary>
        /// Passes the key straight to Localization.GetString. This method keeps no cache of its
        /// own, so each call looks the text up again.
        /// </summary>
        public static string GetString(string key)
        {
            return Localization.GetString(key);
        }
    }

    /// <summary>
    /// Keys of the areas calculator's labels and messages. The "AreasCalculator." prefix keeps them
    /// apart from same-named keys of other tables, such as message001 in Ifc.
    /// </summary>
    public static class AreasCalculator
    {
        public const string labelCommonDoorsWindows = "AreasCalculator.labelCommonDoorsWindows";
        public const string labelDoors = "AreasCalculator.labelDoors";
        public const string labelDoorsMaterials = "AreasCalculator.labelDoorsMaterials";
        public const string labelExcludeRoomsNames = "AreasCalculator.labelExcludeRoomsNames";
        public const string labelFloors = "AreasCalculator.labelFloors";
        public const string labelFloorsMaterial = "AreasCalculator.labelFloorsMaterial";
        public const string labelIncluded = "AreasCalculator.labelIncluded";
        public const string labelRoomParameterArea = "AreasCalculator.labelRoomParameterArea";
        public const string labelRoomParameterFloorAltitude = "AreasCalculator.labelRoomParameterFloorAltitude";
        public const string labelRoomParameterFloorAltitudeRough = "AreasCalculator.labelRoomParameterFloorAltitudeRough";
        public const string labelWindows = "AreasCalculator.labelWindows";
        public const string labelWindowsMaterial = "AreasCalculator.labelWindowsMaterial";
        /// <summary>
        /// The message keys jump from 001 to 003, and only the numbers listed here exist as
        /// constants.
        /// </summary>
        public const string message001 = "AreasCalculator.message001";
        public const string message003 = "AreasCalculator.message003";
        public const string message004 = "AreasCalculator.message004";
        public const string message005 = "AreasCalculator.message005";
    }

    /// <summary>
    /// Keys of the IFC texts, built the same way with the "Ifc." prefix.
    /// </summary>
    public static class Ifc
    {
        public const string message001 = "Ifc.message001";
        public const string message002 = "Ifc.message002";
        public const string message003 = "Ifc.message003";
        public const string message004 = "Ifc.message004";
        public const string message005 = "Ifc.message005";
        public const string message006 = "Ifc.message006";
        public const string message007 = "Ifc.message007";
        public const string message008 = "Ifc.message008";
        public const string message009 = "Ifc.message009";
        public const string messageDeleteElements = "Ifc.messageDeleteElements";
        public const string messageWrongSize = "Ifc.messageWrongSize";
    }
}
