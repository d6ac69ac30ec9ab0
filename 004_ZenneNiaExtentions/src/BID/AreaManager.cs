/*
 * Converts selected model or detail lines into area boundary lines. DrawAreaBoundaryCurves first
 * checks that lines were given and that the active view is an area plan. It also checks that every
 * element is a ModelCurve or DetailCurve of the same kind as the first one, and that model curves
 * sit on the area plan's level. Any failed check shows a localised message and returns Cancelled
 * before anything is drawn. It then draws a boundary curve from a copy of each line's geometry,
 * deletes the original line when that succeeds, and reports how many were added.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using TelveTor.ElementExtentions;
using TelveTor.Geometry;
using Tallenex.Mui;
using ZenneNia.Extentions.Utilities;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.BID
{
    public class AreaManager
    {
        /// <summary>
        /// The document used for the active view, for drawing the new boundary curves and for
        /// deleting the source lines.
        /// </summary>
        Autodesk.Revit.DB.Document _document = null;

        public AreaManager(Document document)
        {
            _document = document;
        }

        public Result DrawAreaBoundaryCurves(List<Autodesk.Revit.DB.Element> els)
        {
            if (els == null || els.Count == 0)
            {
                MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoLinesSelected", "No lines selected."), MessageBoxIcon.Exclamation, true, false);
                return Result.Cancelled;
            }
            // The first element sets the kind, model or detail, that every other selected element
            // must match.
            Autodesk.Revit.DB.Element el = els[0];
            string level = null;
            ViewPlan acitvePlan = _document.ActiveView as Autodesk.Revit.DB.ViewPlan;
            if (acitvePlan == null || acitvePlan.ViewType != ViewType.AreaPlan)
            {
                MessageBoxUtilities.ShowMessage1(Localization.GetString("messageAreaPlanMustBeSelected", "Area Plan must be selected for Model Curves."), MessageBoxIcon.Exclamation, true, false);
                return Result.Cancelled;
            }

            if (el is ModelCurve)
            {
                // The plan's level is read only for model curves; for detail curves the level
                // stays null, and the level check below never applies.
                ElementInfoCS elInfo = new ElementInfoCS(acitvePlan, true);
                level = elInfo.Level;
            }
            List<ElementInfoCS> selectedLinesInfo = new List<ElementInfoCS>();
            foreach (Autodesk.Revit.DB.Element selectedElement in els)
            {
                if (!(selectedElement is ModelCurve) && !(selectedElement is DetailCurve))
                {
                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageSelectedElementsMustBeModelCurveOrDetailCurve", "Selected elements must be Model Curve or Detail Curve."), MessageBoxIcon.Exclamation, true, false);
                    return Result.Cancelled;
                }
                if (el is ModelCurve && !(selectedElement is ModelCurve))
                {
                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageAllLinesMustBeSameType", "All lines must be same type"), MessageBoxIcon.Exclamation, true, false);
                    return Result.Cancelled;
                }
                if (el is DetailCurve && !(selectedElement is DetailCurve))
                {
                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageAllLinesMustBeSameType", "All lines must be same type"), MessageBoxIcon.Exclamation, true, false);
                    return Result.Cancelled;
                }
                ElementInfoCS tempElInfo = new ElementInfoCS(selectedElement, true);
                if (tempElInfo != null)
                {
                    ModelCurve tempModelCurveInfo = tempElInfo.Element as ModelCurve;
                    if (tempModelCurveInfo != null)
                    {
                        // The levels are compared as values returned by ElementInfoCS; a model
                        // curve whose level differs from the area plan's level cancels the whole
                        // operation.
                        if (tempElInfo.Level != level)
                        {
                            MessageBoxUtilities.ShowMessage1(Localization.GetString("messageModelCurvesMustBeInTheSameLevelAsAreaPlan", "Model Curves must be in the same level as Area Plan."), MessageBoxIcon.Exclamation, true, false);
                            return Result.Cancelled;
                        }
                    }
                    selectedLinesInfo.Add(tempElInfo);
                }
            }

            List<ModelCurve> drawedCurves = new List<ModelCurve>();
            if (el is DetailCurve)
            {
                foreach (ElementInfoCS lineInfo in selectedLinesInfo)
                {
                    // Detail lines belong to a view, so each line's owner view is looked up and
                    // used for its new curve. Lines whose owner view is not a plan with an area
                    // scheme are skipped and left in place.
                    Curve boundaryCurve = LocationUtils.GetLocationCurveCurve(lineInfo.Element).Clone();
                    acitvePlan = CollectorUtils.GetElement(lineInfo.Element.Document, lineInfo.Element.OwnerViewId) as ViewPlan;
                    if (acitvePlan != null && acitvePlan.AreaScheme != null)
                    {
                        ModelCurve mc1 = DrawUtils.DrawAreaBoundaryCurve(_document, boundaryCurve, acitvePlan);
                        if (mc1 != null)
                        {
                            drawedCurves.Add(mc1);
                            // The source line is deleted only after its boundary curve has been
                            // created, so a failed draw keeps the original.
                            DocumentUtils.DeleteElement(_document, lineInfo.Element);
                        }
                    }
                }
            }
            else if (el is ModelCurve)
            {
                foreach (ElementInfoCS lineInfo in selectedLinesInfo)
                {
                    Curve boundaryCurve = LocationUtils.GetLocationCurveCurve(lineInfo.Element).Clone();
                    // Model lines are drawn into the active area plan that was checked above.
                    ModelCurve mc1 = DrawUtils.DrawAreaBoundaryCurve(_document, boundaryCurve, acitvePlan);
                    if (mc1 != null)
                    {
                        drawedCurves.Add(mc1);
                        DocumentUtils.DeleteElement(_document, lineInfo.Element);
                    }
                }
            }
            // The message appears only when something was drawn, but the method still returns
            // Succeeded when nothing was. For example, three converted lines give "3 area boundary
            // lines have been added." with the fallback text.
            if (drawedCurves != null && drawedCurves.Count > 0)
            {
                MessageBoxUtilities.ShowMessage1(string.Format(Localization.GetString("messageAreaBoundaryLinesHaveBeenAdded.", "{0} area boundary lines have been added."), drawedCurves.Count.ToString()), MessageBoxIcon.Asterisk, true, false);
            }
            return Result.Succeeded;
        }


    }
}
