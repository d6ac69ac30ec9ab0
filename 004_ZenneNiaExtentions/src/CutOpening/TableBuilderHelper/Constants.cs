using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.CutOpening.TableBuilderHelper
{
    /// <summary>Names of the opening columns of the BID grid and the parameters the openings reader shows.</summary>
    public static class Constants
    {
        /// <summary>Hidden column with the GUID of the row's element pair (ElementPair.PairGuid).</summary>
        public const string ColumnName_PairGuid = "PairGuid";

        /// <summary>The parameters of a crossing element an opening is sized and grouped by: sizes, system, insulation.</summary>
        public static readonly BuiltInParameter[] ReadElementsPredefinedParameters =
        {
            BuiltInParameter.RBS_CURVE_WIDTH_PARAM, BuiltInParameter.RBS_CURVE_HEIGHT_PARAM, BuiltInParameter.RBS_CURVE_DIAMETER_PARAM,
            BuiltInParameter.RBS_PIPE_DIAMETER_PARAM, BuiltInParameter.RBS_CABLETRAY_WIDTH_PARAM, BuiltInParameter.RBS_CABLETRAY_HEIGHT_PARAM,
            BuiltInParameter.RBS_SYSTEM_NAME_PARAM, BuiltInParameter.RBS_SYSTEM_CLASSIFICATION_PARAM, BuiltInParameter.RBS_REFERENCE_INSULATION_THICKNESS
        };
    }
}
