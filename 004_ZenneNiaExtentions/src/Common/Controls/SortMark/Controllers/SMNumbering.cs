/*
 * Numbers elements by a setup. Each element becomes a row of sort keys and mark text, read through
 * SMParameterReader and also from loaded linked documents. Rows are ordered by KeysComparer, and
 * each row's mark (prefix, text, running number and suffix) is written to the sort-mark parameter
 * through SMParameterWriter. Each distinct mark text has its own counter, which begins at the
 * start number. The returned list holds the elements in numbering order.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Controllers
{
    /// <summary>
    /// Writes the marks of a setup (see SMConfig) into the sort-mark parameter of the elements. The
    /// caller holds the transaction.
    /// </summary>
    public static class SMNumbering
    {
        public static void SortMarkElements(List<Element> elements, SMConfig config, out List<Element> sortedElements)
        {
            // Set first so the out list is empty, not null, when there is nothing to number.
            sortedElements = new List<Element>();
            if (elements == null || elements.Count == 0)
                return;

            Document document = elements[0].Document;
            // Links are looked up in the first element's document only; unloaded links have no
            // document and are dropped by the Where.
            List<Document> linkedDocuments = new FilteredElementCollector(document).OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>()
                .Select(link => link.GetLinkDocument()).Where(d => d != null).ToList();
            SMParameterReader reader = new SMParameterReader(elements);

            // Keys has one value per sort parameter, so every row's array has the same length,
            // which KeysComparer relies on. Text drops missing (DBNull) and empty values before
            // joining: 'W', DBNull and '2' with separator '-' give 'W-2'.
            var rows = elements.Select(element => new
            {
                Element = element,
                Keys = config.SortParameters.Select(p => Read(reader, element, p, config, linkedDocuments)).ToArray(),
                Text = string.Join(config.Separator, config.MarkParameters.Select(p => Read(reader, element, p, config, linkedDocuments))
                    .Where(v => !(v is DBNull)).Select(v => Convert.ToString(v, CultureInfo.CurrentCulture)).Where(v => v != ""))
            }).ToList();
            // A stable sort: elements with equal values keep their order.
            rows = rows.Select((row, index) => new { row, index }).OrderBy(r => r.row.Keys, new KeysComparer()).ThenBy(r => r.index).Select(r => r.row).ToList();

            Dictionary<string, int> numbers = new Dictionary<string, int>();
            Dictionary<string, int> subNumbers = new Dictionary<string, int>();
            object[] previousKeys = null;
            string previousText = null;
            foreach (var row in rows)
            {
                // Only the row just before counts: it must have the same mark text and sort keys
                // that KeysComparer finds equal. Equal rows with another row between them do not
                // count.
                bool sameAsPrevious = previousKeys != null && previousText == row.Text && new KeysComparer().Compare(previousKeys, row.Keys) == 0;
                int number;
                // With start 1 and sub-numbering on, rows A(k1), A(k1), A(k2), B(k1) get 1.1, 1.2,
                // 2.1 and 1.1. With it off, A gets 1, 2 and 3, and B gets 1.
                if (!numbers.TryGetValue(row.Text, out number))
                    number = config.StartNumber;
                else if (!(config.SubNumbering && sameAsPrevious))
                    number++;
                numbers[row.Text] = number;

                // Zero-padded to at least one digit: 7 with Digits 3 gives '007', and a number
                // longer than Digits is not cut.
                string numberText = number.ToString("D" + Math.Max(1, config.Digits), CultureInfo.InvariantCulture);
                if (config.SubNumbering)
                {
                    // When sameAsPrevious is true, the previous row had this text and stored its
                    // sub-number, so the key is present.
                    int subNumber = sameAsPrevious ? subNumbers[row.Text] + 1 : 1;
                    subNumbers[row.Text] = subNumber;
                    numberText += "." + subNumber.ToString(CultureInfo.InvariantCulture);
                }
                // Prefix 'P', text 'W', separator '-', number '03' and suffix 'S' give 'PW-03S'.
                // Without text the separator is left out: 'P03S'.
                string mark = config.Prefix + (row.Text == "" ? "" : row.Text + config.Separator) + numberText + config.Suffix;
                SMParameterWriter.SetParameterValueFromDBValue(row.Element, config.PredefinedParameters.ParameterSortMark, mark);
                sortedElements.Add(row.Element);
                previousKeys = row.Keys;
                previousText = row.Text;
            }
        }

        /// <summary>A value the element cannot give (or a value without a mark) reads as DBNull.</summary>
        private static object Read(SMParameterReader reader, Element element, SMParameter parameter, SMConfig config, List<Document> linkedDocuments)
        {
            try
            {
                return reader.GetParameterValueAsDBValue(element, parameter, config, linkedDocuments);
            }
            catch (ArgumentOutOfRangeException)
            {
                return DBNull.Value;
            }
        }

        /// <summary>
        /// Sort values in order of the sort parameters: missing values first, numbers by value, texts with
        /// their digit runs compared as numbers ("9" before "10").
        /// </summary>
        private class KeysComparer : IComparer<object[]>
        {
            public int Compare(object[] x, object[] y)
            {
                for (int i = 0; i < x.Length; i++)
                {
                    int result = CompareValues(x[i], y[i]);
                    if (result != 0)
                        return result;
                }
                return 0;
            }

            private static int CompareValues(object a, object b)
            {
                // Two missing values are equal, and a missing value sorts before a present one.
                if (a is DBNull || b is DBNull)
                    return (a is DBNull ? 0 : 1) - (b is DBNull ? 0 : 1);
                // Two non-strings compare as doubles, so 2.5 comes before 10. A string against a
                // number falls through to comparing their invariant texts.
                if (!(a is string) && !(b is string))
                    return Convert.ToDouble(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(b, CultureInfo.InvariantCulture));
                return CompareTexts(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture));
            }

            private static int CompareTexts(string a, string b)
            {
                int i = 0, j = 0;
                while (i < a.Length && j < b.Length)
                {
                    if (char.IsDigit(a[i]) && char.IsDigit(b[j]))
                    {
                        int startA = i, startB = j;
                        while (i < a.Length && char.IsDigit(a[i])) i++;
                        while (j < b.Length && char.IsDigit(b[j])) j++;
                        // Leading zeros are dropped, then the longer run is the larger number and
                        // runs of equal length compare ordinally. So '9' sorts before '10', and
                        // '007' equals '7', so the walk goes on.
                        string digitsA = a.Substring(startA, i - startA).TrimStart('0'), digitsB = b.Substring(startB, j - startB).TrimStart('0');
                        int result = digitsA.Length != digitsB.Length ? digitsA.Length.CompareTo(digitsB.Length) : string.CompareOrdinal(digitsA, digitsB);
                        if (result != 0)
                            return result;
                    }
                    else
                    {
                        int result = char.ToUpperInvariant(a[i]).CompareTo(char.ToUpperInvariant(b[j]));
                        if (result != 0)
                            return result;
                        i++;
                        j++;
                    }
                }
                // When one text runs out, the one with fewer characters left sorts first: 'Wall'
                // comes before 'wall2', since case is ignored.
                return (a.Length - i).CompareTo(b.Length - j);
            }
        }
    }
}
