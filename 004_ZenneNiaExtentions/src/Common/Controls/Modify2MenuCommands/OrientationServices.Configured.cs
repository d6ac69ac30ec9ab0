using System;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    public static partial class OrientationServices
    {
        private static readonly string[] EightPoints = { "N", "NE", "E", "SE", "S", "SW", "W", "NW" };

        /// <summary>
        /// Writes the instance's orientation as the configuration says (8 or 16 compass points, or
        /// degrees from true north rounded) into its text parameter; false when it has no facing or
        /// no such parameter.
        /// </summary>
        public static bool CalculateElementOrientation(Element element, CalculateOrientationConfig config, string parameterName)
        {
            double angle = GetAngle(element);
            if (double.IsNaN(angle))
                return false;
            string text;
            if (config.Degrees)
                text = Math.Round(angle, (int)config.RoundingDigits).ToString(System.Globalization.CultureInfo.InvariantCulture);
            else if (config.CompassType == CompassType.c8Point)
                text = EightPoints[(int)Math.Round(angle / 45) % 8];
            else
                text = ((Orientation)((int)Math.Round(angle / 22.5) % 16 + 1)).ToString();
            Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(element, parameterName);
            return parameter != null && parameter.StorageType == StorageType.String && parameter.Set(text);
        }

        /// <summary>The angle (0 to 360, clockwise from true north) the instance faces; NaN when it has no facing.</summary>
        private static double GetAngle(Element element)
        {
            FamilyInstance instance = element as FamilyInstance;
            if (instance == null || instance.FacingOrientation == null)
                return double.NaN;
            double angle = Math.Atan2(instance.FacingOrientation.X, instance.FacingOrientation.Y) * 180 / Math.PI;
            angle -= element.Document.ActiveProjectLocation.GetProjectPosition(XYZ.Zero).Angle * 180 / Math.PI;
            return ((angle % 360) + 360) % 360;
        }
    }
}
