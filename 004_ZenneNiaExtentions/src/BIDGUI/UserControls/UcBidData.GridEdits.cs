/*
 * Keeps the bid data grid, its Revit elements and its grouping tree in step. A single-cell edit is
 * checked against the parameter's storage type, then written back to the element inside a
 * transaction run through the modal-or-modeless task executor. After that the cell and its paired
 * original row are refreshed from the stored value. Other members recalculate formula-driven
 * parameters, merge new rows into the bound table and hang every row of the shared data table
 * under tree nodes built from the group fields. The allowCellValueChanged flag gates both cell
 * handlers.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementExtentions.StorageClasses;
using TelveTor.ElementUtils;
using TelveTor.Utilities;

using Tallenex.Mui;
using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
using ZenneNia.Extentions.BIDGUI.BidDataFormMultiConfiguration;
using ZenneNia.Extentions.BIDGUI.Utils;
using ZenneNia.Extentions.CalculateValue;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ModifyModlessFormControls = ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Utilities;


namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    public partial class UcBidData : UserControl
    {

        /// <summary>
        /// Standard designer cleanup: the components container is released only on an explicit
        /// dispose, never during finalization, before the base control disposes itself.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Checks an edit only while allowCellValueChanged is set, only for non-blank text, and
        /// only when exactly one element is selected. Blank input and multi-selection pass through
        /// unchecked.
        /// </summary>
        protected virtual void dataGridView_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            if (this.allowCellValueChanged)
            {
                try
                {
                    if (e.FormattedValue != null && !String.IsNullOrWhiteSpace(e.FormattedValue.ToString())) 
                    {
                        List<ElementAndParameterInfoList> elementsAndParameters = BidDataUtils.GetSelectedElementsAndReadParameters(this.dataGridView);
                        if (elementsAndParameters != null && elementsAndParameters.Count == 1)
                        {
                            String columnName = this.dataGridView.Columns[e.ColumnIndex].Name;
                            // StorageType.None is passed as the type argument to
                            // GetParameterFromList, and the column name selects the parameter.
                            // Only Double parameters are checked further; other storage types are
                            // accepted as typed.
                            ParameterInfo parameterInfo = elementsAndParameters[0].GetParameterFromList(columnName, StorageType.None); 
                            if (parameterInfo != null && parameterInfo.StorageType == StorageType.Double)
                            {
                                // isValid starts true and becomes false as soon as either parser
                                // accepts the text. e.Cancel ends up true only when both parsers
                                // reject it, so "12.5" passes at the first step and unit-formatted
                                // text can still pass at the second.
                                Boolean isValid = true;
                                Double doubleValue = 0;
                                if (DoubleUtilities.TryParse(e.FormattedValue.ToString(), out doubleValue))
                                {
                                    // validation successful
                                    isValid = false;
                                }
                                if (isValid)
                                {
                                    DocumentHolder.CurrentProjectDocument.GetUnits(); 
                                    // Second attempt: parses the text using the project's unit
                                    // settings and the parameter definition's unit type.
                                    if (UnitFormatUtils.TryParse(DocumentHolder.CurrentProjectDocument.GetUnits(), parameterInfo.P.Definition.UnitType, e.FormattedValue.ToString(), out doubleValue))
                                    {
                                        // validation successful
                                        isValid = false;
                                    }
                                }
                                e.Cancel = isValid;
                            }
                        }
                    }
                }
                catch
                {
                    // Any exception while reading the selection or parameters rejects the edit,
                    // which keeps the cell in edit mode.
                    e.Cancel = true;
                }
            }
        }

        /// <summary>
        /// Runs only while allowCellValueChanged is set, and clears the flag when it finishes. Once
        /// one edit has been handled, later value changes are ignored until the flag is set again.
        /// </summary>
        protected virtual void dataGridView_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            
            if (this.allowCellValueChanged)
            {
                try
                {
                    // Negative indexes come from header cells, so only real data cells are
                    // processed.
                    if (e.RowIndex >= 0 && e.ColumnIndex >= 0)
                    {
                        List<ElementAndParameterInfoList> elementsAndParameters = BidDataUtils.GetSelectedElementsAndReadParameters(this.dataGridView);
                        if (elementsAndParameters != null && elementsAndParameters.Count == 1 && elementsAndParameters[0].ParameterInfoList != null && elementsAndParameters[0].ParameterInfoList.Count > 0)
                        {
                            String columnName = this.dataGridView.Columns[e.ColumnIndex].Name;
                            ParameterInfo parameterInfoGridChanged = elementsAndParameters[0].GetParameterFromList(columnName, StorageType.None);
                            if (parameterInfoGridChanged != null)
                            {
                                // Cuts the element's parameter list down to the changed parameter.
                                // The task method checks for a list of exactly one, so this
                                // narrowing is what lets it proceed.
                                elementsAndParameters[0].ParameterInfoList = new List<ParameterInfo> { parameterInfoGridChanged }; 

                                // The Revit write is wrapped in a delegate so the task executor
                                // can run it modally or defer it to the modeless domain named by
                                // ModelessDomainName. The closure keeps the narrowed list and the
                                // event args.
                                Action ExecuteMe = delegate
                                    {
                                        dataGridView_CellValueChanged_Task(elementsAndParameters, e);
                                    };
                                ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(ExecuteMe, ModelessDomainName);
                            }
                        }
                    }
                }
                catch
                {
                }

                this.allowCellValueChanged = false;
            }
        }

        /// <summary>
        /// Writes the edited cell value to the parameter through
        /// ParameterUtils.SetParameterValueNonApi. The grid is only refreshed if that call reports
        /// success. Every exception is swallowed.
        /// </summary>
        private void dataGridView_CellValueChanged_Task(List<ElementAndParameterInfoList> elementsAndParameters, DataGridViewCellEventArgs e)
        {
            try
            {
                if (elementsAndParameters != null && elementsAndParameters.Count == 1 && elementsAndParameters[0].ParameterInfoList != null && elementsAndParameters[0].ParameterInfoList.Count == 1)
                {
                    ParameterInfo parameterInfoGridChanged = elementsAndParameters[0].ParameterInfoList[0];
                    if (parameterInfoGridChanged != null)
                    {
                        // The transaction caption comes from the localized menu text, so the
                        // change appears under that name.
                        StartTransaction(Localization.GetString("menuItemChangeValue")); 
                            if (ParameterUtils.SetParameterValueNonApi(DocumentHolder.CurrentProjectDocument, parameterInfoGridChanged.P, this.dataGridView.Rows[e.RowIndex].Cells[e.ColumnIndex].Value))
                            {
                                
                                // Regenerates the document and refreshes the active view before
                                // the transaction is ended and before the grid is updated. The
                                // grid then reads values that reflect the change.
                                DocumentRefreshUtils.RegenerateWithRefreshActiveView(DocumentHolder.ActiveUiDocument);
                                EndTransaction(false, false); 

                                this.UpdateBoundedTableRowValue(e, elementsAndParameters[0].Element, parameterInfoGridChanged.P);
                            }
                    }
                }
            }
            catch
            {
            }
            finally
            {
                // Runs on every path, including a failed set or an exception. It is the only
                // EndTransaction call when the set returns false.
                EndTransaction(true, false);
            }
        }


        /// <summary>
        /// Re-reads the changed parameter and pushes its formatted string into both the visible
        /// cell and the matching original row. The grid and its saved copy stay in agreement.
        /// </summary>
        private void UpdateBoundedTableRowValue(DataGridViewCellEventArgs e, Autodesk.Revit.DB.Element element, Autodesk.Revit.DB.Parameter p)
        {
            if (e.RowIndex >= 0 && e.ColumnIndex >= 0)
            {
                List<Element> elements = new List<Element>();
                elements.Add(element);
                // elements is passed by reference, so RefreshDataTable can replace or empty the
                // list. Only the changed parameter's name is requested.
                RefreshDataTable(ref elements, new List<String> { p.Definition.Name });
                // A null or empty list after the refresh sends control to the tree cleanup branch
                // instead of the cell update.
                if (elements != null && elements.Count > 0) 
                {
                    // Takes the value as a display string, so the cell shows the parameter's
                    // formatted text rather than the raw text the user typed.
                    object parameterValue = ParameterUtils.GetParameterValueString(p, false);

                    this.dataGridView.Rows[e.RowIndex].Cells[e.ColumnIndex].Value = parameterValue;

                    // _newOldRows maps a bound row to its original row. The original is updated at
                    // the same column index only when a mapping exists and it is not null.
                    DataRow row = ((DataRowView)this.dataGridView.Rows[e.RowIndex].DataBoundItem).Row;
                    if (_newOldRows.ContainsKey(row))
                    {
                        DataRow rowOrig = _newOldRows[row]; if (rowOrig != null)
                        { 
                            rowOrig[e.ColumnIndex] = parameterValue;
                        }
                    }
                }
                else
                {
                    RefreshTreeByEliminatingDestryedElementsInMainTable();
                }
            }
        }

        public void OnSchedulableFieldColorCheckBoxChanged(bool isChecked)
        {
            try
            {
                // Turns coloring on before repainting. The isChecked argument is not read here, so
                // unchecking also runs ColorCells.
                performColoring = true;
                ColorCells();
                this.dataGridView.Refresh();
            }
            catch
            {
            }
        }


        /// <summary>
        /// Runs only when the shared table has rows and a parameter info list column. Each
        /// available formula with text and a target parameter is calculated over all elements in
        /// the table, and the whole view is then refreshed.
        /// </summary>
        public void RecalculateAllFormulas()
        {
            try
            {
                if (BidDataHolder.DT != null && BidDataHolder.DT.Rows != null && BidDataHolder.DT.Rows.Count > 0 && BidDataHolder.DT.Columns.Contains(GlobalConstantsBid.BidBrowserField_ParameterInfoList))
                {
                    List<Element> elements = BidDataUtils.GetDataTableRowsElements(BidDataHolder.DT);
                    if (elements != null && elements.Count > 0)
                    {
                        ProgressUtilities.ShowProgress(Localization.GetString("messageRecalculatingParameterValuesByFormulas"), true, true);

                        String libraryFileLocation = LibraryLocation;
                        // Picks the imperial check family file for any display unit other than
                        // METRIC, otherwise the metric one. The file is looked up inside
                        // LibraryLocation.
                        String fileName = ((DocumentHolder.DisplayUnitSystem != DisplayUnit.METRIC) ? GlobalConstantsBid.File_I_FormulaCheckFamily : GlobalConstantsBid.File_M_FormulaCheckFamily);
                        String checkFormulaFileFullName = System.IO.Path.Combine(libraryFileLocation, fileName);

                        foreach (ParameterFormulas formula in FormMultiConfigurationController._formulasController.AvailableFormulasForParameters.Formulas)
                        {
                            // Cancellation is tested before and after each formula, so a user stop
                            // ends the loop between formulas but never interrupts one in progress.
                            if (ProgressUtilities.WasTerminatedByUser())
                                break;
                            if (formula != null && formula.CurrentFormula != null && formula.Parameter != null && !String.IsNullOrWhiteSpace(formula.CurrentFormula.formulaTXT))
                            {
                                ProgressUtilities.SetStatus(String.Format(Localization.GetString("messageCalculatingFormula"), formula.CurrentFormula.formulaTXT));
                                formula.CurrentFormula.CalculateFormulaForElements(DocumentHolder.CurrentProjectDocument, elements, formula.Parameter, checkFormulaFileFullName, this.IsModeless);
                            }
                            if (ProgressUtilities.WasTerminatedByUser())
                                break;
                        }
                        ProgressUtilities.Hide(); 

                        // Refreshes the grid after the progress window is hidden, so newly written
                        // parameter values appear.
                        RefreshAllDataByUpdatingInfoAndSavedParameters();
                    }
                }
            }
            catch (Exception ex)
            {
                // On failure the progress window is closed first, so the message box is not hidden
                // behind it.
                ProgressUtilities.Hide();
                DebugUtils.WriteLine(" RecalculateAllFormulas()  ", ex);
                System.Windows.Forms.MessageBox.Show(ex.Message);
                try
                {
                    // Still attempts a refresh so the grid shows whatever the formulas already
                    // wrote. A second failure is only logged.
                    RefreshAllDataByUpdatingInfoAndSavedParameters();
                }
                catch (Exception refreshEx)
                {
                    DebugUtils.WriteLine(" RecalculateAllFormulas()  ", refreshEx);
                }
            }
        }


        /// <summary> 
        /// Adds only new added rows to grid. In newDataTable are present rows for query "select * from BidTable where FKIdE in (ids of new added elements)"
        /// </summary>
        /// <param name="newDataTable"></param>
        public void AddNewDataRowsToGrid(DataTable newDataTable)
        {
            try
            {
                // The grid may be bound to a DataTable or to a DataView; in the view case the
                // underlying table is used. Any other binding leaves oldDataTable null and nothing
                // is added.
                DataTable oldDataTable = dataGridView.DataSource as DataTable;
                if (oldDataTable == null && dataGridView.DataSource is DataView)
                {
                    oldDataTable = (dataGridView.DataSource as DataView).Table; 
                }
                if (oldDataTable != null && oldDataTable.Columns != null)
                {
                    foreach (DataRow newRow in newDataTable.Rows)
                    {
                        // New rows that fail the current filter are skipped, so the grid keeps
                        // showing only matching rows.
                        if (FilterAndSortControl.CheckRowFilter(newRow, oldDataTable))
                        {
                            // Rows are copied by column name into a fresh row of the bound table
                            // rather than imported, so the new row takes the bound table's schema.
                            DataRow oldRow = oldDataTable.NewRow();
                            foreach (DataColumn col in oldDataTable.Columns)
                            {
                                try
                                {
                                    // A column missing from the new table makes DataRow's indexer
                                    // throw. The empty catch leaves that cell at its default, and
                                    // the rest of the row is still copied.
                                    oldRow[col.ColumnName] = newRow[col.ColumnName];
                                }
                                catch
                                {
                                }
                            }
                            oldDataTable.Rows.Add(oldRow);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" AddNewDataRowsToGrid(DataTable newDataTable)  ", ex);
            }
        }

        public void RemoveDataRowsFromGrid(List<int> elementIdsForRemove)
        {
            BidDataUtils.RemoveDataRowsFromGrid(this.dataGridView, elementIdsForRemove);
        }

        /// <summary>
        /// Files every row of the shared data table under a path of tree nodes, one level per group
        /// field, and records the row against the deepest node in _treeRows. Existing nodes are
        /// reused, so it can run again without duplicating nodes or rows.
        /// </summary>
        public void AddNewDataRowentryToTreeView()
        {
            treeView.BeginUpdate();
            TreeNode node = null;
            // Creates the single root node only when the tree is empty. It is labelled with the
            // project information name, or with the localized document caption when that name is
            // blank.
            if (treeView.Nodes == null || treeView.Nodes.Count == 0)
            {
                
                if (!string.IsNullOrWhiteSpace(this.BidDataHolder.DocumentHolder.ProjectInformationName))
                {
                    node = treeView.Nodes.Add(this.BidDataHolder.DocumentHolder.ProjectInformationName);
                }
                else
                {
                    node = treeView.Nodes.Add(Localization.GetString("globalCaptionDocument"));
                }                
            }
            else
            {
                node = treeView.Nodes[0];
            }
            foreach (DataRow row in this.BidDataHolder.DT.Rows)
            {
                DataRow origRow = row;
                TreeNode baseTreeNode = node;

                foreach (string sortGroupField in _groupFields)
                {
                    // Group fields missing from the table are skipped and add no tree level.
                    if (this.BidDataHolder.DT.Columns.Contains(sortGroupField))
                    {
                        object sortGroupFieldValue = origRow[sortGroupField];

                        TreeNode dupTreeNodeForFilter = null;
                        foreach (TreeNode existingTreeNode in baseTreeNode.Nodes)
                        {
                            BidBrowserTreeViewTag controlTreeTag = existingTreeNode.Tag as BidBrowserTreeViewTag;
                            // Matches an existing child by the grouped value stored in its tag,
                            // not by its text. A DBNull cell therefore matches a node created
                            // earlier for DBNull.
                            if (sortGroupFieldValue.Equals(controlTreeTag.FieldValue))
                            {
                                dupTreeNodeForFilter = existingTreeNode;
                                break;
                            }
                        }

                        // We didn't find a dupe, create a new tree node entry
                        if (dupTreeNodeForFilter == null)
                        {
                            // Null or empty values isn't nice to look at in the list, so create a special tag that will
                            // provide a cleaner message
                            if (sortGroupFieldValue == null || String.IsNullOrEmpty(sortGroupFieldValue.ToString()))
                            {
                                // A database null reads as DBNull, whose text is empty, so it also
                                // gets the localized empty label. Example: with group fields Level
                                // then Type, a row with Level "L1" and an empty Type ends up under
                                // root, then "L1", then the empty label node.
                                dupTreeNodeForFilter = baseTreeNode.Nodes.Add(TranslationUtilities.GetMessageText("globalCaptionEmptyPlus"));
                            }
                            else
                            {
                                dupTreeNodeForFilter = baseTreeNode.Nodes.Add(sortGroupFieldValue.ToString());
                            }
                            // The tag keeps the field name and raw value so later rows, and the
                            // tree's own handlers, can match this node exactly.
                            dupTreeNodeForFilter.Tag = new BidBrowserTreeViewTag(sortGroupField, sortGroupFieldValue, null);
                        }

                        baseTreeNode = dupTreeNodeForFilter;
                    }
                }

                // _treeRows keys are leaf nodes. The list is created on first use, and the
                // Contains check stops a row from being listed twice when this method runs again.
                if (!_treeRows.ContainsKey(baseTreeNode))
                    _treeRows.Add(baseTreeNode, new List<DataRow>());

                if (!_treeRows[baseTreeNode].Contains(origRow))
                    _treeRows[baseTreeNode].Add(origRow);
            }
            // Paired with BeginUpdate so the tree repaints once after all nodes are added.
            treeView.EndUpdate();
        }
    }
}
