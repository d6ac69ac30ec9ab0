using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace ZenneNia.UnitUtilities
{
    /// <summary>
    /// Converts between Revit's internal units (feet, square feet, radians, ...) and display units: given
    /// ones, or the document's for a unit type (its Project Units), rounded to their accuracy where asked.
    /// </summary>
    public static class MyUnit
    {
        public static double CovertToAPI(double value, DisplayUnitType displayUnitType)
        {
            return UnitUtils.ConvertToInternalUnits(value, displayUnitType);
        }

        public static double CovertToAPI(double value, Document document, UnitType unitType = UnitType.UT_Length)
        {
            return CovertToAPI(value, document.GetDisplayUnitType(unitType));
        }

        public static double CovertFromAPI(DisplayUnitType displayUnitType, double value)
        {
            return UnitUtils.ConvertFromInternalUnits(value, displayUnitType);
        }

        public static double CovertFromAPI(Document document, UnitType unitType, double value)
        {
            return CovertFromAPI(document.GetDisplayUnitType(unitType), value);
        }

        /// <summary>The document's display unit for a unit type.</summary>
        public static DisplayUnitType GetDisplayUnitType(this Document document, UnitType unitType)
        {
            return document.GetUnits().GetFormatOptions(unitType).DisplayUnits;
        }

        /// <summary>The number of decimals the document shows for a unit type (from its accuracy, e.g. 0.01 gives 2).</summary>
        public static int GetDispalyUnitRounding(UnitType unitType, Document document)
        {
            double accuracy = document.GetUnits().GetFormatOptions(unitType).Accuracy;
            if (accuracy <= 0 || accuracy >= 1)
                return 0;
            return (int)Math.Ceiling(-Math.Log10(accuracy) - 1e-9);
        }

        public static double ConvertFromApiWithRounding(this double value, DisplayUnitType displayUnitType, UnitType unitType, Document document)
        {
            return Math.Round(CovertFromAPI(displayUnitType, value), GetDispalyUnitRounding(unitType, document));
        }

        /// <summary>A length as the document shows it, e.g. "1250" in millimetres.</summary>
        public static object ConvertFromApiToVisibleStringValue(double value, Document document)
        {
            return ConvertFromApiWithRounding(value, document.GetDisplayUnitType(UnitType.UT_Length), UnitType.UT_Length, document).ToString();
        }

        /// <summary>A double parameter's value in its display unit, rounded as its document shows that unit type.</summary>
        public static object CovertFromApiWithRounding(Parameter parameter)
        {
            return CovertFromApiWithRounding(parameter, new Dictionary<DisplayUnitType, int>());
        }

        /// <summary>Same, keeping the number of decimals found for each display unit in the given dictionary.</summary>
        public static object CovertFromApiWithRounding(Parameter parameter, Dictionary<DisplayUnitType, int> roundings)
        {
            DisplayUnitType displayUnitType = parameter.DisplayUnitType;
            if (!roundings.TryGetValue(displayUnitType, out int decimals))
            {
                decimals = GetDispalyUnitRounding(parameter.Definition.UnitType, parameter.Element.Document);
                roundings[displayUnitType] = decimals;
            }
            return Math.Round(CovertFromAPI(displayUnitType, parameter.AsDouble()), decimals);
        }

        /// <summary>"Metric" or "Imperial": the document's unit system.</summary>
        public static string GetUnitSystem(Document document)
        {
            return document.DisplayUnitSystem == DisplayUnit.METRIC ? "Metric" : "Imperial";
        }

        /// <summary>A length in the user's units (millimetres when metric, inches when imperial) in feet.</summary>
        public static double UserUnitsToFeet(double value, string unitSystem)
        {
            return unitSystem == "Metric" ? value / 304.8 : value / 12.0;
        }
    }
}
