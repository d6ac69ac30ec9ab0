using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// The settings the openings share: which categories cut and which are cut, the opening
    /// families' parameter names and the edition switches.
    /// </summary>
    public static class GlobalParametersOpenings
    {
        /// <summary>Why a crossing gets no opening.</summary>
        public enum ExcludeReason
        {
            NotExcluded,
            NotSupportedHost,
            HostIsFaceWall,
            ParallelToLocationLine,
            IntersectingHorizontalHostNotVertical,
            IntersectingCylindrical,
            IntersectingRuledFace,
            IntersectionNotFoundForLocationLine
        }

        /// <summary>The PRO edition: of two crossings the higher comes first.</summary>
        public static bool PRO = false;

        /// <summary>The light edition: wall crossings are taken from the faces hit only.</summary>
        public static bool LIGHT = false;

        /// <summary>The grid column that holds an opening's change.</summary>
        public const string ChangeTypeOpeningFiledName = "OpeningChangeType";

        /// <summary>The shared parameter file of the openings' marking, shape and elevation parameters.</summary>
        public const string File_T4R_Cut_Opening_SharedParameters = "T4R_Cut_Opening_SharedParameters.txt";

        /// <summary>Width, height and diameter of the opening families.</summary>
        public const string b_ParameterName = "b";
        public const string h_ParameterName = "h";
        public const string D_ParameterName = "D";

        public const string ParameterName_Depth = "Depth";
        public const string ParameterName_CutOffset = "Cut Offset";
        public const string ParameterName_Additional_Top_Cut_Offset = "Additional Top Cut Offset";
        public const string ParameterName_Additional_Bottom_Cut_Offset = "Additional Bottom Cut Offset";

        /// <summary>Ducts, pipes, cable trays, conduits and flexible ducts.</summary>
        public static readonly List<int> predefinedCategoriesCutting = new List<int>
        {
            (int)BuiltInCategory.OST_DuctCurves,
            (int)BuiltInCategory.OST_PipeCurves,
            (int)BuiltInCategory.OST_CableTray,
            (int)BuiltInCategory.OST_Conduit,
            (int)BuiltInCategory.OST_FlexDuctCurves
        };

        /// <summary>The openings inserted for crossings are generic models.</summary>
        public static readonly List<int> openingCategories = new List<int> { (int)BuiltInCategory.OST_GenericModel };

        /// <summary>Windows and doors, which get structural openings.</summary>
        public static readonly List<int> StructuralOpeningCategories = new List<int>
        {
            (int)BuiltInCategory.OST_Windows,
            (int)BuiltInCategory.OST_Doors
        };

        /// <summary>Hosts that only a vertical run may cut.</summary>
        public static readonly List<int> predefinedHorizontalHostCategotries = new List<int>
        {
            (int)BuiltInCategory.OST_Floors,
            (int)BuiltInCategory.OST_Ceilings,
            (int)BuiltInCategory.OST_Roofs,
            (int)BuiltInCategory.OST_StructuralFoundation
        };

        /// <summary>Beams and columns: cut through their outer faces.</summary>
        public static List<int> predefinedColumnCategoriesToCut()
        {
            return new List<int> { (int)BuiltInCategory.OST_StructuralFraming, (int)BuiltInCategory.OST_StructuralColumns };
        }

        public static List<int> PredefinedHostCategoriesToCut()
        {
            List<int> categories = new List<int> { (int)BuiltInCategory.OST_Walls };
            categories.AddRange(predefinedHorizontalHostCategotries);
            categories.AddRange(predefinedColumnCategoriesToCut());
            return categories;
        }
    }
}
