using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using TelveTor.Geometry;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;
using ZenneNia.Extentions.Common.InterferenceCheck.WithTable;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Start
{
    /// <summary>
    /// Where ducts, pipes, cable trays and conduits (the selected ones, else all of them) cross
    /// walls, shown in the Modify browser as a clash tree: each run under its grouping fields with the
    /// walls it crosses, or (Reverse) each wall with the runs that cross it.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class ClashTreeCommand : IExternalCommand
    {
        private static readonly BuiltInCategory[] RunCategories =
        {
            BuiltInCategory.OST_DuctCurves, BuiltInCategory.OST_PipeCurves, BuiltInCategory.OST_CableTray, BuiltInCategory.OST_Conduit
        };

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIApplication uiApp = commandData.Application;
            Document document = uiApp.ActiveUIDocument.Document;
            DataTable relations = BidBrowserModify2.NewElementRelations();
            Dictionary<int, Element> crossing = new Dictionary<int, Element>();
            foreach (MEPCurve run in GetRuns(uiApp))
            {
                Line line = ((LocationCurve)run.Location).Curve as Line;
                BoundingBoxXYZ box = run.get_BoundingBox(null);
                if (line == null || box == null)
                    continue;
                foreach (Wall wall in new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_Walls).WhereElementIsNotElementType()
                    .WherePasses(new BoundingBoxIntersectsFilter(new Outline(box.Min, box.Max))).Cast<Wall>())
                {
                    if (IntersectionUtils.FindIntersectionsLineBoundsCurves(line, wall).Count == 0)
                        continue;
                    relations.Rows.Add(run.UniqueId, wall.UniqueId);
                    crossing[run.Id.IntegerValue] = run;
                    crossing[wall.Id.IntegerValue] = wall;
                }
            }
            if (relations.Rows.Count == 0)
            {
                MessageBoxUtilities.ShowText(Localization.GetString("messageNoCrossings", "No duct, pipe, cable tray or conduit crosses a wall."),
                    System.Windows.Forms.MessageBoxIcon.Information);
                return Result.Cancelled;
            }
            using (MODIFY2_TEST form = new MODIFY2_TEST())
            {
                form.Text = Localization.GetString("commandClashTree", "Clash tree");
                form.FormController = new Modify2CommonCommandsForInterference();
                form.Load += (sender, e) => ShowCrossings(form, relations);
                form.ShowDialog(uiApp, null, crossing.Values.Select(element => new ElementInfoCS(element)).ToList(), new HashSet<ElementInfoCS>(),
                    "sp_ClashTree.xml");
            }
            return Result.Succeeded;
        }

        private static IEnumerable<MEPCurve> GetRuns(UIApplication uiApp)
        {
            Document document = uiApp.ActiveUIDocument.Document;
            List<MEPCurve> selected = uiApp.ActiveUIDocument.Selection.GetElementIds().Select(id => document.GetElement(id)).OfType<MEPCurve>().ToList();
            if (selected.Count > 0)
                return selected;
            return RunCategories.SelectMany(category => new FilteredElementCollector(document).OfCategory(category).WhereElementIsNotElementType().OfType<MEPCurve>());
        }

        /// <summary>The rows get their elements' unique ids, the relations and the clash tree, turned round by the browser's Reverse box.</summary>
        private static void ShowCrossings(MODIFY2_TEST form, DataTable relations)
        {
            BidBrowserModify2 browser = form.elementBrowser.bidBrowser;
            DataTable table = form.elementBrowser._dataTable;
            if (!table.Columns.Contains(GlobalConstantsBid.ColumnName_UNIQUE_ID))
                table.Columns.Add(GlobalConstantsBid.ColumnName_UNIQUE_ID, typeof(string));
            foreach (DataRow row in table.Rows)
            {
                ElementInfoCS info = row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                row[GlobalConstantsBid.ColumnName_UNIQUE_ID] = info == null || info.Element == null ? "" : info.Element.UniqueId;
            }
            browser.ElementRelations = relations;
            browser.CheckBoxInverseTreeDependence.Text = Localization.GetString("checkBoxInverseTreeDependence", "Reverse");
            browser.CheckBoxInverseTreeDependence.Visible = true;
            browser.CheckBoxInverseTreeDependence.Checked = BidBrowserModify2.ClashDependenceSessionValue;
            form.FormClosing += (sender, e) => browser.SetClashDepenedenceSessionValue();
            browser.CheckBoxInverseTreeDependence.CheckedChanged += (sender, e) =>
            {
                SetTreeController(browser);
                browser.UpdateTree();
            };
            SetTreeController(browser);
            browser.UpdateTree();
        }

        private static void SetTreeController(BidBrowserModify2 browser)
        {
            browser.treeViewController = browser.CheckBoxInverseTreeDependence.Checked
                ? (ITreeViewController)new SprinklerSystemIntersectTreeView_Reverse_Controller { bidBrowser = browser }
                : new SprinklerSystemIntersectTreeViewController { bidBrowser = browser };
        }
    }
}
