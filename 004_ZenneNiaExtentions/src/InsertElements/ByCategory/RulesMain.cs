using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.Geometry;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.InsertElements.ByCategory.Interfaces;
using ZenneNia.Extentions.InsertElements.ByCategory.Rules;
using ZenneNia.Extentions.InsertElements.InsertElements;

namespace ZenneNia.Extentions.InsertElements.ByCategory
{
    /// <summary>
    /// Runs the insert rule chosen for a family type's row against the related elements, and holds
    /// the placement the rules share.
    /// </summary>
    public class RulesMain
    {
        private readonly ElementInfoCS _elementInfo4Symbol;
        private readonly List<ElementInfoCS> _relatedElements;

        public RulesMain(ElementInfoCS elementInfo4Symbol, List<ElementInfoCS> relatedElements)
        {
            _elementInfo4Symbol = elementInfo4Symbol;
            _relatedElements = relatedElements;
        }

        /// <summary>The rule of the row's chosen configuration item; false when it has none or placed nothing.</summary>
        public bool InsertElements()
        {
            RulesConfiguration.RulesConfigurationItem item = _elementInfo4Symbol.AdditionalProperties.GetValue(FamilySymbolController.SelectedConfigurationRule_ParameterName)
                as RulesConfiguration.RulesConfigurationItem;
            IRule rule = item == null ? null : GetRule(item.Rule);
            rule = rule == null ? null : rule.Init(_elementInfo4Symbol, _relatedElements);
            return rule != null && rule.Execute();
        }

        private static IRule GetRule(ElementInserRulesType type)
        {
            switch (type)
            {
                case ElementInserRulesType.ElementsUnderWindowPower:
                    return new UnderWindowsPower();
            }
            return null;
        }

        /// <summary>
        /// Places the type under the window: on its room's boundary where it comes nearest the
        /// window, at the rule's "Elevation" above the window's level, in the window's phase.
        /// element is null when the window has no room or level.
        /// </summary>
        public static void InsetUnderWindow2SpatialElement(FamilySymbol symbol, FamilyInstance window, RuleParameterSet prs, out Element element)
        {
            element = null;
            try
            {
                SpatialElement spatialElement = ElementInfoCS.GetSpatialElement(window, false);
                Level level = LevelUtils.GetLevel(window);
                if (spatialElement == null || level == null)
                    return;
                SpatialElementBoundaryOptions options = new SpatialElementBoundaryOptions();
                options.SpatialElementBoundaryLocation = SpatialElementBoundaryLocation.Finish;
                XYZ windowPoint = LocationUtils.GetLocationPointPoint(window);
                XYZ nearestPoint = null;
                CurveArrayUtils.GetNearestCurve(SpatialElementUtils.GetBoundaryCurveList(spatialElement, options), windowPoint, ref nearestPoint);
                if (nearestPoint == null)
                    return;
                double elevation = prs == null ? 0 : prs.GetValueDouble(window.Document, UnitType.UT_Length, "Elevation", 0);
                Document document = window.Document;
                FamilyInstance instance = document.Create.NewFamilyInstance(new XYZ(nearestPoint.X, nearestPoint.Y, level.Elevation + elevation), symbol, level, StructuralType.NonStructural);
                Parameter phase = instance.get_Parameter(BuiltInParameter.PHASE_CREATED);
                Parameter windowPhase = window.get_Parameter(BuiltInParameter.PHASE_CREATED);
                if (phase != null && windowPhase != null && !phase.IsReadOnly)
                    phase.Set(windowPhase.AsElementId());
                element = instance;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" InsetUnderWindow2SpatialElement ", ex);
            }
        }
    }
}
