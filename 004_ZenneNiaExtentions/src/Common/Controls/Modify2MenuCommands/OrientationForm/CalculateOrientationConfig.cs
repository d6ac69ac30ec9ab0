using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm
{
    /// <summary>
    /// How orientations are written: as compass points (8 or 16) or as the angle from true north in
    /// degrees, rounded to RoundingDigits. Kept in CalculateOrientationConfig.xml.
    /// </summary>
    public class CalculateOrientationConfig
    {
        public const string FileName = "CalculateOrientationConfig.xml";

        public CompassType CompassType { get; set; } = CompassType.c16Point;
        public RoundingDigits RoundingDigits { get; set; } = RoundingDigits.Zero;
        public bool Degrees { get; set; }

        /// <summary>The saved configuration, or the default (16 compass points).</summary>
        public static CalculateOrientationConfig GetConfiguration()
        {
            return ApplicationData.DeserializeXml(typeof(CalculateOrientationConfig), FileName, true) as CalculateOrientationConfig ?? new CalculateOrientationConfig();
        }

        public void Save()
        {
            ApplicationData.SerializeXml(this, FileName);
        }
    }
}
