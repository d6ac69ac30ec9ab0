/*
 * Wraps one split line of text fields, read by position or by a name mapped to a position. Numbers
 * are expected with a dot as decimal separator, which is swapped for the current culture's
 * separator before parsing; any value above zero reads as true.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace ZenneNia.Extentions.Forms.SharedParameterCreationManager
{
    public class FamilyDataRow
    {
        private string[] dataLine;
        private Dictionary<string, int> parameterIndex;
        private bool replace;

        internal FamilyDataRow(string[] dataLine, Dictionary<string, int> parameterIndex)
        {
            this.dataLine = dataLine;
            this.parameterIndex = parameterIndex;
            // Checked once per row; for example, under a culture with a comma separator, "1.5"
            // becomes "1,5" before parsing.
            replace = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator != ".";
        }

        public string this[int key]
        {
            get
            {
                return dataLine[key];
            }
        }

        public string this[string key]
        {
            get
            {
                return dataLine[parameterIndex[key]];
            }
        }

        public double GetAsDouble(string key)
        {
            string value = dataLine[parameterIndex[key]];
            if (replace)
            {
                value = value.Replace(".", CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator);
            }
            return double.Parse(value);
        }

        public bool GetAsBool(string key)
        {
            // An unknown key throws from the dictionary and non-numeric text throws from
            // double.Parse; "0" or "-1" give false.
            double value = GetAsDouble(key);
            if (value > 0)
            {
                return true;
            }
            return false;
        }

    }
}
