using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls.SortGrids
{
    /// <summary>
    /// Names grid lines in sequence: grids named by numbers get 1, 2, 3, ..., grids named by letters
    /// get A, B, C, ... (after the last letter AA, AB, ...), each kind ordered across its lines: left
    /// to right, or bottom to top for lines running along X.
    /// </summary>
    public static class SortGrids
    {
        /// <summary>
        /// ascending false names them the other way round; alphabet null takes the alphabet of each
        /// kind's first letter (Latin or Cyrillic). The caller holds the transaction.
        /// </summary>
        public static void Sort(Document document, bool ascending, AlphabetInfo alphabet, List<Element> grids)
        {
            List<Grid> lines = grids.OfType<Grid>().Where(g => g.Curve is Line).ToList();
            var kinds = lines.GroupBy(g => GetSymbolType(g.Name)).ToList();

            // Names are unique in a project, so the grids first take names of their own.
            foreach (Grid grid in lines)
                grid.Name = "~" + grid.UniqueId;

            foreach (var kind in kinds)
            {
                List<Grid> ordered = kind.OrderBy(Across).ToList();
                if (!ascending)
                    ordered.Reverse();
                AlphabetInfo letters = alphabet ?? AlphabetInfo.GetAlphabetInfoFromCharacter(kind.Select(g => g.Name).FirstOrDefault());
                for (int i = 0; i < ordered.Count; i++)
                    ordered[i].Name = GetName(kind.Key, letters, i);
            }
        }

        /// <summary>
        /// The kind of a grid's name by its first character: digits, lower or upper case letters.
        /// </summary>
        public static SymbolType GetSymbolType(string name)
        {
            if (string.IsNullOrEmpty(name))
                return SymbolType.Undefined;
            if (char.IsDigit(name[0]))
                return SymbolType.Numeric;
            if (char.IsLower(name[0]))
                return SymbolType.Lower;
            if (char.IsUpper(name[0]))
                return SymbolType.Upper;
            return SymbolType.Undefined;
        }

        /// <summary>
        /// The name of the index-th grid of a kind (from 0): the number, or letters counted in the
        /// alphabet like spreadsheet columns (A..Z, AA, AB, ...). Grids of no kind are numbered.
        /// </summary>
        public static string GetName(SymbolType kind, AlphabetInfo alphabet, int index)
        {
            if (kind != SymbolType.Upper && kind != SymbolType.Lower)
                return (index + 1).ToString();
            int first = kind == SymbolType.Upper ? alphabet.LettersStartingIndexUpper : alphabet.LettersStartingIndexLower;
            string name = "";
            int rest = index + 1;
            while (rest > 0)
            {
                rest--;
                name = (char)(first + rest % alphabet.NumberOfLetters) + name;
                rest /= alphabet.NumberOfLetters;
            }
            return name;
        }

        /// <summary>The grid's place across the lines: its offset along the normal of its direction.</summary>
        private static double Across(Grid grid)
        {
            Line line = (Line)grid.Curve;
            XYZ direction = line.Direction;
            XYZ normal = new XYZ(-direction.Y, direction.X, 0);
            if (normal.X < -1e-9 || (Math.Abs(normal.X) <= 1e-9 && normal.Y < 0))
                normal = normal.Negate();
            return Math.Round(line.Origin.DotProduct(normal), 6);
        }
    }
}
