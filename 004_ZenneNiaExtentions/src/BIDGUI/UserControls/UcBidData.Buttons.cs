/*
 * Handlers behind the BID data control's buttons and the commands of its tree's context menu.
 * Export and table drawing use the grid as currently shown. Parameter and category selection
 * replace what BidDataHolder and the configuration controller hold, then rebuild the table and
 * view. Commands that write to the model run through TaskExecutor.ExecuteTaskModalOrModless with
 * ModelessDomainName inside StartTransaction and EndTransaction. They set ExecuteUpdater to false
 * while writing, so the modeless updater returns early for those changes. They then refresh only
 * the written elements through RefreshDataLIGHT.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
using ZenneNia.Extentions.BIDGUI.Forms;
using ZenneNia.Extentions.BIDGUI.Utils;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Export2Excel;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    /// <summary>The BID data control's buttons and the commands of its tree.</summary>
    public partial class UcBidData : UserControl
    {
        /// <summary>
        /// Row height and column width handed to BidDataTableDrawer.DrawTable for the drawn table.
        /// </summary>
        private const double TableRowHeightMm = 6;
        private const double TableColumnWidthMm = 30;

        /// <summary>Writes the grid as shown to the Excel workbook the user names.</summary>
        private void buttonExport2Excel_ClickTask()
        {
            string path = BrowseUtilities.BrowseForFilePath(null, "Excel|*.xlsx", true, false);
            // A null or empty path returns before anything is written.
            if (string.IsNullOrEmpty(path))
                return;
            Excel.ExportToExcel(dataGridView, path);
        }

        /// <summary>Draws the grid as shown into the active view as a table.</summary>
        private void buttonDrawTable_ClickTask()
        {
            TaskExecutor.ExecuteTaskModalOrModless(() =>
            {
                // The drawing runs in one transaction named after the button's text. An
                // exception's message is shown to the user instead of propagating. The finally
                // block calls EndTransaction(true) on every exit.
                try
                {
                    StartTransaction(buttonDrawTable.Text);
                    BidDataTableDrawer.DrawTable(dataGridView, document.ActiveView, TableRowHeightMm, TableColumnWidthMm);
                    EndTransaction(false);
                }
                catch (Exception exception)
                {
                    MessageBoxUtilities.ShowTextError(exception.Message);
                }
                finally
                {
                    EndTransaction(true);
                }
            }, ModelessDomainName);
        }

        /// <summary>The columns: the user picks among the shown elements' parameters; the choice is saved.</summary>
        private void buttonSelectParameters_ClickTask()
        {
            // A one-column table of distinct parameter names, sorted, is the list the user picks
            // from. A name shared by several parameters appears once.
            DataTable table = new DataTable("Parameters");
            table.Columns.Add("Name", typeof(string));
            foreach (string name in BidDataHolder.AllParameters.Select(p => p.Name).Distinct().OrderBy(n => n))
                table.Rows.Add(name);
            using (FormShowData form = new FormShowData(table.DefaultView, Localization.GetString("buttonSelectParameters"), DataGridViewSelectionMode.FullRowSelect,
                null, new[] { 300 }, new[] { Localization.GetString("globalCaptionParameterName") }, -1))
            {
                // Once the dialog is shown, rows whose name matches a currently selected parameter
                // are preselected, so the current choice is the starting selection.
                form.ShowDataAfterShown += (s, e) =>
                {
                    foreach (DataGridViewRow row in form.dataGrid.Rows)
                        row.Selected = BidDataHolder.SelectedParameters.Any(p => p.Name == (string)row.Cells["Name"].Value);
                };
                if (form.ShowDialog() != DialogResult.OK)
                    return;
                HashSet<string> chosen = new HashSet<string>(form.dataGrid.SelectedRows.Cast<DataGridViewRow>().Select(r => (string)r.Cells["Name"].Value));
                // Chosen parameters that were already selected keep their old order and come
                // first. Other chosen ones follow in AllParameters order, skipping names already
                // in the list. Example: selected [A, B], chosen {B, C}, AllParameters [C, A, B]
                // gives [B, C].
                List<ParameterInfo> parameters = BidDataHolder.SelectedParameters.Where(p => chosen.Contains(p.Name)).ToList();
                parameters.AddRange(BidDataHolder.AllParameters.Where(p => chosen.Contains(p.Name) && !parameters.Any(q => q.Name == p.Name)));
                BidDataHolder.SelectedParameters = parameters;
                // The new choice is saved through the controller before the table is rebuilt, so
                // it outlives this session.
                FormContentController.SaveSelectedParameters(parameters);
            }
            allowCellValueChanged = false;
            BidDataHolder.BuildTable(false);
            RefreshView();
        }

        /// <summary>Shows the elements of the categories the user picks, with those categories' saved columns and grouping.</summary>
        private void buttonSelectCategories_ClickTask()
        {
            HashSet<int> categories = SelectCategories();
            // Null means no choice was made, and nothing changes.
            if (categories == null)
                return;
            List<ElementInfoCS> infos = BidDataHolder.ConvertElementsToElementInfo(GetElementsOfCategories(categories));
            // If the picked categories give no elements, only the message is shown. The previous
            // categories, elements and controller stay as they were, because they are assigned
            // after this check.
            if (infos.Count == 0)
            {
                MessageBoxUtilities.ShowMessage("messageNoDataToProcess", MessageBoxIcon.Exclamation);
                return;
            }
            _extractedCategories = categories;
            BidDataHolder.AllElements = infos;
            // A new controller replaces the old one for the new configuration category name. It
            // gets the holder's default parameters and grouping and the library location before
            // InitController and RefreshConfiguration run.
            FormContentController = new ElementInfoBidDataController(GetConfigurationCategoryName());
            FormContentController.FormDefaultParameters = BidDataHolder.FormDefaultParameters;
            FormContentController.FormDefaultGrouping = BidDataHolder.FormDefaultGrouping;
            FormContentController.LibraryLocation = LibraryLocation;
            if (FormMultiConfigurationController != null)
                FormMultiConfigurationController.InitController(this, false);
            SetFormNameByCategories();
            RefreshConfiguration();
        }

        /// <summary>The tree's grouping fields: the user chooses them in the grouping dialog; the tree is built anew.</summary>
        private void buttonGrouping_ClickTask()
        {
            Common.Controls.DataSerializations.ElementFilter filter;
            ElementFilterSelected filterSelected;
            FormContentController.GetFilter(out filter, out filterSelected);
            // Without a grouping filter no dialog opens.
            if (filter == null)
                return;
            using (FormConfgirueGrouping form = new FormConfgirueGrouping(filter, filterSelected, buttonConfigureGrouping.Text))
            {
                // Cancel leaves the group fields and tree as they were. On OK the dialog is
                // disposed first, then the group fields are loaded again and the tree is rebuilt.
                if (form.ShowDialog() != DialogResult.OK)
                    return;
            }
            LoadGroupFields();
            UpdateTree();
        }

        #region Tree commands

        /// <summary>
        /// The four heat-gain handlers differ only in the parameter name they pass to
        /// SetNodeSpacesValue.
        /// </summary>
        private void MaxHeatGainPerSqFt_Click(object sender, EventArgs e)
        {
            SetNodeSpacesValue("MaxHeatGainPerSqFt", sender);
        }

        private void MinHeatGainPerSqFt_Click(object sender, EventArgs e)
        {
            SetNodeSpacesValue("MinHeatGainPerSqFt", sender);
        }

        private void MaxHeatGainPerCfm_Click(object sender, EventArgs e)
        {
            SetNodeSpacesValue("MaxHeatGainPerCfm", sender);
        }

        private void MinHeatGainPerCfm_Click(object sender, EventArgs e)
        {
            SetNodeSpacesValue("MinHeatGainPerCfm", sender);
        }

        /// <summary>
        /// Writes the number the user types into the parameter of that name of the spaces under the
        /// selected tree node (those that have it).
        /// </summary>
        private void SetNodeSpacesValue(string parameterName, object sender)
        {
            TreeNode node = treeView.SelectedNode;
            // With no selected node nothing happens.
            if (node == null)
                return;
            // The node's rows are mapped to elements. Only Space elements that have the named
            // parameter are kept, and the other rows are skipped without notice.
            List<Element> spaces = GetNodeRows(node).Select(BidDataUtils.GetElement).Where(el => el is Space && el.GetParameter(parameterName) != null).ToList();
            if (spaces.Count == 0)
            {
                MessageBoxUtilities.ShowMessage("messageNoSelectedElementsInTable", MessageBoxIcon.Information);
                return;
            }
            // The sender's text is both the dialog caption and the transaction name. The dialog
            // asks for a double.
            FormGetValue form = new FormGetValue(sender.ToString(), typeof(double));
            if (form.ShowDialog() != DialogResult.OK)
                return;
            object value = form.ReturnValueObject;
            TaskExecutor.ExecuteTaskModalOrModless(() =>
            {
                // Switched off so the model updater skips these writes, because the written rows
                // are refreshed here instead. The finally block switches it back on even after an
                // exception.
                ExecuteUpdater = false;
                try
                {
                    StartTransaction(sender.ToString());
                    // Each space is written separately. Only those for which SetParameterValue
                    // returns true are kept. If none are written, EndTransaction(false) and the
                    // refresh are skipped.
                    List<Element> written = spaces.Where(space => ParameterUtils.SetParameterValue(space, parameterName, value)).ToList();
                    if (written.Count > 0)
                    {
                        EndTransaction(false);
                        // Only the written elements are refreshed, and only for this one
                        // parameter.
                        RefreshDataLIGHT(written, new List<string> { parameterName }, AddToSelectedAndAllParametersIfNotExist(parameterName, written));
                    }
                }
                catch
                {
                }
                finally
                {
                    EndTransaction(true);
                    ExecuteUpdater = true;
                }
            }, ModelessDomainName);
        }

        /// <summary>Moves the spaces selected in the grid into the zone the node is named after.</summary>
        private void SetZones_Click(TreeNode node)
        {
            // Works on the spaces selected in the grid, not on the rows under the clicked node.
            // Rows of other categories are ignored.
            List<Space> spaces = BidDataUtils.GetSelectedElementsOfCategory(dataGridView, (int)BuiltInCategory.OST_MEPSpaces).Cast<Space>().ToList();
            if (spaces.Count == 0)
                return;
            TaskExecutor.ExecuteTaskModalOrModless(() =>
            {
                ExecuteUpdater = false;
                try
                {
                    List<Zone> zones = new FilteredElementCollector(document).OfClass(typeof(Zone)).Cast<Zone>().ToList();
                    // The zone is matched by name to the node's text, and the first match wins.
                    // With no match the lambda returns, but the finally block still runs.
                    Zone zone = zones.FirstOrDefault(z => z.Name == node.Text);
                    if (zone == null)
                        return;
                    StartTransaction(Localization.GetString("menuItemSetZone"));
                    List<Element> processed = new List<Element>();
                    // ChangeSpaceZone gets every zone in the document and fills processed through
                    // ref. Only when it returns true is the transaction ended with false and are
                    // the processed elements refreshed.
                    if (ChangeSpaceZone(spaces, zone, zones, ref processed))
                    {
                        EndTransaction(false);
                        RefreshDataLIGHT(processed, null, false);
                    }
                }
                catch
                {
                }
                finally
                {
                    EndTransaction(true);
                    ExecuteUpdater = true;
                }
            }, ModelessDomainName);
        }

        #endregion
    }
}
