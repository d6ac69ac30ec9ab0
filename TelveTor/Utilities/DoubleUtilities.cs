using System;
using System.Globalization;

namespace TelveTor.Utilities
{
    public static class DoubleUtilities
    {
        /// <summary>
        /// Values closer than this count as equal (lengths in feet, angles in radians).
        /// </summary>
        public const double Tolerance = 1e-6;

        public static bool IsDoublesEqual(double value1, double value2)
        {
            return Math.Abs(value1 - value2) < Tolerance;
        }

        /// <summary>
        /// Rounds to the nearest multiple of step, e.g. 347 with step 10 gives 350.
        /// </summary>
        public static double RoundOff(double value, int step)
        {
            return Math.Round(value / step, MidpointRounding.AwayFromZero) * step;
        }

        /// <summary>
        /// Parses a plain number written with either a point or a comma as the decimal separator;
        /// text with units or letters is refused.
        /// </summary>
        public static bool TryParse(string text, out double value)
        {
            value = 0;
            if (string.IsNullOrWhiteSpace(text))
                return false;
            return double.TryParse(text.Trim().Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out value);
        }
    }
}
