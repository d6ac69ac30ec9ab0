using System.Collections.Generic;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.UnitUtilities;

namespace ZenneNia.Extentions.IFC
{
    /// <summary>
    /// Settings of the IFC duct and pipe rebuild: the insulation thickness (feet, on each side) that
    /// an imported element's outer sizes include, per pipe and per duct section. They hold for the
    /// session; Configure edits them.
    /// </summary>
    public static class ConstantsIfc
    {
        public const string PipeInsulationThickness_ParameterName = "PipeInsulationThickness";
        public const string DuctInsulationThicknessRectangular_ParameterName = "DuctInsulationThicknessRectangular";
        public const string DuctInsulationThicknessRound_ParameterName = "DuctInsulationThicknessRound";
        public const string DuctInsulationThicknessOval_ParameterName = "DuctInsulationThicknessOval";

        /// <summary>The current settings; null until InitDefault or Configure sets them.</summary>
        public static RuleParameterSet ParameterSet;

        /// <summary>
        /// Sets and returns the defaults: no insulation, shown as lengths in the document's units.
        /// </summary>
        public static RuleParameterSet InitDefault(Document document)
        {
            RuleParameterSet rps = new RuleParameterSet();
            rps.RuleParameters = new List<RuleParameter>();
            string displayFormat = "{0:0." + new string('#', MyUnit.GetDispalyUnitRounding(UnitType.UT_Length, document)) + "}";

            rps.AddRuleParameter(document, PipeInsulationThickness_ParameterName,
                Localization.GetString("globalCaptionPipeInsulationThickness", "Pipe insulation thickness"),
                UnitType.UT_Length, 0, displayFormat);
            rps.AddRuleParameter(document, DuctInsulationThicknessRectangular_ParameterName,
                Localization.GetString("globalCaptionDuctInsulationThicknessRectangular", "Rectangular duct insulation thickness"),
                UnitType.UT_Length, 0, displayFormat);
            rps.AddRuleParameter(document, DuctInsulationThicknessRound_ParameterName,
                Localization.GetString("globalCaptionDuctInsulationThicknessRound", "Round duct insulation thickness"),
                UnitType.UT_Length, 0, displayFormat);
            rps.AddRuleParameter(document, DuctInsulationThicknessOval_ParameterName,
                Localization.GetString("globalCaptionDuctInsulationThicknessOval", "Oval duct insulation thickness"),
                UnitType.UT_Length, 0, displayFormat);

            ParameterSet = rps;
            return rps;
        }
    }
}
