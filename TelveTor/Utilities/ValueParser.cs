namespace TelveTor.Utilities
{
    /// <summary>Reads values of grid cells and table fields whatever they hold.</summary>
    public static class ValueParser
    {
        /// <summary>A bool, or text or a number that reads as one (true, yes, 1); false for anything else.</summary>
        public static bool TryParseToBool(object value)
        {
            if (value is bool)
                return (bool)value;
            if (value == null || value is System.DBNull)
                return false;
            string text = value.ToString().Trim();
            bool result;
            if (bool.TryParse(text, out result))
                return result;
            double number;
            if (double.TryParse(text, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out number))
                return number != 0;
            return text.Equals("yes", System.StringComparison.OrdinalIgnoreCase);
        }
    }
}
