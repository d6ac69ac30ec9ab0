/*
 * Adds context-menu commands to the bid data grid that write Revit parameter values: pasting a
 * list of values down a column, copying one parameter's value into another, changing a value
 * through a typed-value or material dialog, computing values from formulas, and showing room wall
 * data. Most click handlers wrap their work in an Action and hand it to
 * TaskExecutor.ExecuteTaskModalOrModless with ModelessDomainName, so the executor decides how it
 * runs for modal or modeless hosting. Each write task first clears ExecuteUpdater and sets it back
 * at the end. It opens a transaction with StartTransaction and calls EndTransaction(false, false)
 * only when at least one element changed. After that it calls RefreshDataLIGHT with just the
 * changed elements and parameter names.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using TelveTor.ElementExtentions;
using ZenneNia.Extentions.BIDGUI.BidDataFormMultiConfiguration;
using ZenneNia.Extentions.BIDGUI.Utils;
using ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions.StorageClasses;
using TelveTor.ElementUtils.StorageClasses;
using Tallenex.Mui;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    public partial class UcBidData : UserControl
    {
        #region Copy

        /// <summary>
        /// Acts only when exactly one cell is selected and the cellValues field is not null. Values
        /// are applied down the selected cell's column, starting at its row, one row per value. For
        /// example, with row 5 selected and three values, rows 5, 6 and 7 receive values 0, 1 and
        /// 2. Values that fall past the last row are dropped.
        /// </summary>
        public void menuItemPaste_Click(object sender, EventArgs e)
        {
            if (dataGridView.SelectedCells.Count == 1 && cellValues != null)
            {
                DataGridViewCell selectedCell = dataGridView.SelectedCells[0];
                int currentRowIndex = selectedCell.RowIndex;
                List<ElementParameterAndObject> elementsToModify = new List<ElementParameterAndObject>();


                foreach (var value in cellValues)
                {
                    if (currentRowIndex < dataGridView.Rows.Count)
                    {
                        // A row whose element and parameters cannot be read is skipped, but it
                        // still uses up its value.
                        ElementAndParameterInfoList elementAndParameterInfoList = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetElementAndReadParameters(dataGridView.Rows[currentRowIndex]);
                        if (elementAndParameterInfoList != null)
                        {
                            // The column name is the parameter key. A row whose element lacks that
                            // parameter is skipped in the same way.
                            ParameterInfo parameterOnCurrentRow = elementAndParameterInfoList.GetParameterFromList(selectedCell.OwningColumn.Name, StorageType.None);

                            if (parameterOnCurrentRow != null )
                            {
                                elementsToModify.Add(new ElementParameterAndObject(elementAndParameterInfoList.Element, parameterOnCurrentRow.P, value));
                            }
                        }
                    }
                    // The row index advances on every value whether or not it was used, so value i
                    // always targets the start row plus i.
                    currentRowIndex = currentRowIndex + 1;
                }

                if (elementsToModify != null && elementsToModify.Count > 0)
                {
                    // The closure captures the column name and the collected list, and the
                    // executor runs it later.
                    Action execute = () =>
                    {
                        SetValuesForElementsAndParameter_Task(selectedCell.OwningColumn.Name, elementsToModify);
                    };

                    ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(execute, ModelessDomainName);
                }
            }
        }

        /// <summary>
        /// Writes each entry's value through SetParameterValueNonApi. Entries with a null element
        /// or parameter, or whose write returns false, are left out of the refresh list. The commit
        /// and the refresh of only this column happen when at least one write succeeded. The catch
        /// swallows every exception, so ExecuteUpdater is still restored after a failure.
        /// </summary>
        public void SetValuesForElementsAndParameter_Task(string parameterName, List<ElementParameterAndObject> elementsToModify)
        {
            ExecuteUpdater = false;
            try
            {
                if (elementsToModify != null && elementsToModify.Count > 0)
                {
                    // The transaction reuses the copy-value caption as its name.
                    StartTransaction(Tallenex.Mui.Localization.GetString("menuItemCopyValue"));

                    List<Element> proceedElements = new List<Element>();

                    foreach (ElementParameterAndObject elementAndParameter in elementsToModify)
                    {
                        if (elementAndParameter != null && elementAndParameter.Element != null &&
                            elementAndParameter.Param != null && 
                            ParameterUtils.SetParameterValueNonApi(DocumentHolder.CurrentProjectDocument,
                                                                    elementAndParameter.Param,
                                                                    elementAndParameter.Value))
                        {
                            proceedElements.Add(elementAndParameter.Element);
                        }
                    }
                    if (proceedElements != null && proceedElements.Count > 0)
                    {
                        // The commit comes before the refresh, so the grid rereads values from the
                        // committed state. The finally block still calls EndTransaction(true,
                        // false) afterwards.
                        EndTransaction(false, false);
                        RefreshDataLIGHT(proceedElements, new System.Collections.Generic.List<string>(new string[] { parameterName }), false);
                    }
                }
            }
            catch { }
            finally
            {
                EndTransaction(true, false);
            }
            ExecuteUpdater = true;
        }

        /// <summary>
        /// Defers the copy-value work to the task executor so it runs in the right modal or
        /// modeless context.
        /// </summary>
        public void menuItemCopyValue_Click(object sender, EventArgs e)
        {
            Action execute = () =>
            {
                menuItemCopyValue_ClickTask(sender, e);
            };

            ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(execute, ModelessDomainName);
        }

        /// <summary>
        /// GetParameterNameFrom supplies the target parameter name and its elements from the grid
        /// selection. The user then picks a source parameter from the other grid columns, and the
        /// source's value is copied into the target for every element. With only one element
        /// selected, the copy is widened to all elements in the grid.
        /// </summary>
        public void menuItemCopyValue_ClickTask(object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            try
            {
                string parameterName;
                Autodesk.Revit.DB.Parameter parameter;
                List<Element> elements;
                Autodesk.Revit.DB.Category category = null;

                if (ParameterSelectionUtils.GetParameterNameFrom(dataGridView, DocumentHolder.CurrentProjectDocument, out parameterName, out parameter, out elements, out category))
                {
                    if (elements != null && elements.Count > 0 && !string.IsNullOrWhiteSpace(parameterName))
                    {

                        // Excludes the element-name and element-id columns, and keeps only columns
                        // that resolve to a parameter on the first element. A column missing on
                        // that element is not offered even if other elements have it.
                        List<KeyValuePair<string, Parameter>> parametersList = dataGridView.Columns.Cast<DataGridViewColumn>()
                            .Where(col => col.Name != GlobalConstantsBid.ColumnName_ElementName && col.Name != GlobalConstantsBid.ColumnName_ElementId)
                            .Select(col => new { ColumnName = col.Name, Param = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetParameterByName(elements.First(), col.Name) })
                            .Where(bi => bi.Param != null)
                            .Select(bi => new KeyValuePair<string, Parameter>(bi.ColumnName, bi.Param)).ToList();

                        System.Data.DataTable dt = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.PrepareDataTable(parametersList);


                        if (dt != null)
                        {
                            string gridColumnName = Localization.GetString(@"globalCaptionParameter");
                            string dialogTitle = Localization.GetString(@"globalCaptionSelectToWhatToCopy");
                            // The first dialog column is 300 wide, and its header appends the name
                            // of ParameterType.Text to the parameter-name caption.
                            ZenneNia.Extentions.Common.Forms.FormShowData frm = new ZenneNia.Extentions.Common.Forms.FormShowData(dt.DefaultView, dialogTitle, DataGridViewSelectionMode.FullRowSelect, new bool[] { true, false }, new int[] { 300 }, new string[] { Localization.GetString(@"globalCaptionParameterName") + @" [" + Autodesk.Revit.DB.ParameterType.Text.ToString() + @"]", gridColumnName });

                            frm.ShowDataCellDoubleClick += ZenneNia.Extentions.Common.Controls.SortMark.InstaceTextParametersGetter.FormShowData_CellDoubleClick;
                            frm.dataGrid.MultiSelect = false;

                            if (frm.ShowDialog() == DialogResult.OK && frm.dataGrid.SelectedRows != null && frm.dataGrid.SelectedRows.Count > 0)
                            {
                                // A single selected element, for example one clicked cell, widens
                                // the copy to every element in the grid rows.
                                if (elements.Count == 1)
                                {
                                    elements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetGridViewRowsElements(dataGridView);
                                }
                                if (elements != null && elements.Count > 0)
                                {
                                    // The returned flag says whether the whole grid must be
                                    // rebuilt. It is passed on to RefreshDataLIGHT.
                                    bool toRefreshFullGridData = AddToSelectedAndAllParametersIfNotExist(parameterName, elements);

                                    System.Windows.Forms.DataGridViewSelectedRowCollection selectedRows = frm.dataGrid.SelectedRows;
                                    List<Element> proceedElements = new List<Element>();

                                    StartTransaction(Tallenex.Mui.Localization.GetString("menuItemCopyValue"));
                                    // MultiSelect is off and the loop breaks after its first pass,
                                    // so only the first selected row is used as the source.
                                    foreach (System.Windows.Forms.DataGridViewRow row in selectedRows)
                                    {
                                        // The source Parameter object is stored in the row's
                                        // parameter cell, and its definition name is used as the
                                        // source name.
                                        var param = row.Cells[GlobalConstantsBid.ColumnName_Parameter].Value as Autodesk.Revit.DB.Parameter;

                                        foreach (var element in elements)
                                        {
                                            try
                                            {
                                                // Linked elements are skipped. Each element has its
                                                // own try, so one failure does not stop the rest.
                                                if (element != null && !DocumentUtils.IsElementLinked(element, DocumentHolder.CurrentProjectDocument))
                                                {
                                                    // The arguments are the element, then the source
                                                    // parameter name, then the target parameter name.
                                                    // Only elements for which the call returns true are
                                                    // refreshed.
                                                    if (TelveTor.ElementUtils.ParameterUtils.CopyParameterInstanceOrType(element, param.Definition.Name, parameterName))
                                                    {
                                                        proceedElements.Add(element);
                                                    }
                                                }
                                            }
                                            catch
                                            {
                                            }
                                        }
                                        break;
                                    }
                                    // Commits and refreshes only the target column, widened to the
                                    // full grid when the flag is set.
                                    if (proceedElements.Count > 0)
                                    {
                                        EndTransaction(false, false);
                                        RefreshDataLIGHT(proceedElements, new System.Collections.Generic.List<string>(new string[] { parameterName }), toRefreshFullGridData);

                                    }
                                }
                                else
                                {
                                    MessageBox.Show(Localization.GetString("messageNoSelectedElementsInTable"), sender.ToString(), MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                            }
                        }
                    }
                }
                // Also covers the cases where GetParameterNameFrom returned false or gave back no
                // elements.
                if (elements == null || elements.Count == 0)
                {
                    MessageBox.Show(Localization.GetString("messageNoSelectedElementsInTable"), sender.ToString(), MessageBoxButtons.OK, MessageBoxIcon.Information);

                }
            }
            catch
            {
            }
            finally
            {
                EndTransaction(true, false);
            }

            ExecuteUpdater = true;
        }

        #endregion




        #region ChangeValue

        /// <summary>
        /// Defers the change-value work to the task executor.
        /// </summary>
        public void menuItemChangeValue_Click(object sender, EventArgs e)
        {
            Action execute = () =>
            {
                menuItemChangeValue_ClickTask(sender, e);
            };

            ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(execute, ModelessDomainName);
        }

        /// <summary>
        /// The parameter is taken from the first selected column. The selected rows then follow one
        /// of three paths. If no element has an ElementId-stored parameter of that name, a typed
        /// value is asked for and written. Otherwise, a material parameter opens a material picker,
        /// and a family type parameter is handed to menuItemReplaceNestedType_Click_Task. Any
        /// exception is logged, and EndTransaction(true, false) runs in finally.
        /// </summary>
        public virtual void menuItemChangeValue_ClickTask(object sender, EventArgs e)
        {
            ExecuteUpdater = false;
            try
            {
                List<ElementAndParameterInfoList> elements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetSelectedElementsAndReadParameters(dataGridView);
                if (elements != null && elements.Count > 0)
                {
                    List<DataGridViewColumn> selectedColumns = TelveTor.Utilities.DgvUtils.GetSelectedColumns(dataGridView);
                    if (selectedColumns != null && selectedColumns.Count > 0)
                    {
                        string parameterName = selectedColumns[0].Name;

                        // This branch runs only when the check for ElementId storage is false,
                        // meaning plain text, number or similar values.
                        if (!ElementAndParameterInfoList.CheckIfListContainsElementIdParameterStorageType(elements, parameterName))
                        {
                            // The first element's parameter sets the storage type and unit type of
                            // the value dialog. The dialog is seeded from the first selected cell.
                            TelveTor.ElementExtentions.ParameterInfo parameterToModify = elements[0].GetParameterFromList(parameterName, StorageType.None);

                            if (parameterToModify != null)
                            {
                                ZenneNia.Extentions.Common.Controls.FormGetValue frm = new ZenneNia.Extentions.Common.Controls.FormGetValue(Tallenex.Mui.Localization.GetString("menuItemChangeValue"), dataGridView.SelectedCells[0],
                                    parameterToModify.StorageType, DocumentHolder.CurrentProjectDocument.GetUnits(), parameterToModify.P.Definition.UnitType);

                                if (frm.ShowDialog() == DialogResult.OK)
                                {
                                    string transactionName = "";
                                    // When the sender's string contains "datagrid" in any case,
                                    // the localized caption names the transaction. Otherwise the
                                    // sender's own ToString() text is used.
                                    if (sender.ToString().ToLower().Contains("datagrid"))
                                    {
                                        transactionName = Tallenex.Mui.Localization.GetString("menuItemChangeValue");
                                    }
                                    else
                                    {
                                        transactionName = sender.ToString();
                                    }
                                    StartTransaction(transactionName);
                                    List<Element> proceedElements = new List<Element>();
                                    List<string> parameterNames = new List<string>();
                                    foreach (ElementAndParameterInfoList element in elements)
                                    {
                                        try
                                        {
                                            if (element.Element != null && !DocumentUtils.IsElementLinked(element.Element, DocumentHolder.CurrentProjectDocument))
                                            {
                                                var parameterInfo = element.GetParameterFromList(parameterName, StorageType.None);
                                                // Read-only parameters are skipped. The same dialog
                                                // value is written to every remaining element.
                                                if (parameterInfo != null && !parameterInfo.IsReadOnly)
                                                {
                                                    if (ParameterUtils.SetParameterValueNonApi(DocumentHolder.CurrentProjectDocument, parameterInfo.P, frm.ReturnValueObject))
                                                    {
                                                        proceedElements.Add(element.Element);
                                                        // Only parameterName is ever added, so the list
                                                        // holds at most one name.
                                                        if (!parameterNames.Any(p => p == parameterName))
                                                        {
                                                            parameterNames.Add(parameterName);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        catch { }
                                    }
                                    // Commits only if at least one write succeeded.
                                    if (proceedElements.Count > 0 && parameterNames.Count > 0)
                                    {
                                        EndTransaction(false, false);
                                        RefreshDataLIGHT(proceedElements, parameterNames, false);
                                    }
                                }
                            }
                        }
                        else if (ElementAndParameterInfoList.CheckIfListContainsMaterialTypeParameter(elements, parameterName))
                        {
                            //SELECT MATERIAL
                            string transactionName = "";
                            if (sender.ToString().ToLower().Contains("datagrid"))
                            {
                                transactionName = Tallenex.Mui.Localization.GetString("menuItemChangeValue");
                            }
                            else
                            {
                                transactionName = sender.ToString();
                            }
                            StartTransaction(transactionName);
                            List<Element> proceedElements = new List<Element>();
                            // ChangeMaterial asks for the material and fills proceedElements with
                            // the elements it changed. The transaction is committed here only when
                            // that list is not empty.
                            ChangeMaterial(parameterName, elements, out proceedElements);
                            if (proceedElements != null && proceedElements.Count > 0)
                            {
                                EndTransaction(false, false);
                                RefreshDataLIGHT(proceedElements, new System.Collections.Generic.List<string>(new string[] { parameterName }), false);

                            }
                        }
                        else if (ElementAndParameterInfoList.CheckIfListContainsFamilyTypeParameterType(elements, parameterName))
                        {
                            //SELECT FAMILY TYPE
                            menuItemReplaceNestedType_Click_Task(sender, e);
                        }

                    }
                }
            }
            catch (System.Exception exc)
            {
                // Errors are logged rather than shown. The finally block still ends the
                // transaction.
                TelveTor.DebugUtilities.DebugUtils.WriteLine(" menuItemChangeValue_Click(System.Object sender, System.EventArgs e)  ", exc);
            }
            finally
            {
                EndTransaction(true, false);
            }
            ExecuteUpdater = true;
        }

        /// <summary>
        /// Shows a material list and assigns the chosen material's id to the named parameter on
        /// each element. It returns the picked material's name and outputs the changed elements. It
        /// returns an empty string and an empty list unless the reference parameter found across
        /// the list is ElementId-stored and of Material type.
        /// </summary>
        private string ChangeMaterial(string parameterName, List<ElementAndParameterInfoList> elementsToChange, out List<Element> proceedElements)
        {
            proceedElements = new List<Element>();
            string selectedMaterialName = string.Empty;
            ParameterInfo parameterInfo = ElementAndParameterInfoList.GetParameterFromList(elementsToChange, parameterName, StorageType.ElementId);

            if (parameterInfo != null && parameterInfo.StorageType == StorageType.ElementId && parameterInfo.ParameterType == Autodesk.Revit.DB.ParameterType.Material)
            {
                // The table of selectable materials comes from the current project document.
                System.Data.DataTable dt = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.PrepareDataTAbleForChangeMaterial(DocumentHolder.CurrentProjectDocument);
                if (dt != null)
                {
                    string dialogTitle = "Change Material";
                    ZenneNia.Extentions.Common.Forms.FormShowData frm = new ZenneNia.Extentions.Common.Forms.FormShowData(dt.DefaultView, dialogTitle, DataGridViewSelectionMode.FullRowSelect, new bool[] { true, false }, new int[] { 300 }, new string[] { "Material", "" });
                    frm.Width = 300;
                    frm.EnableDoubleClick();
                    frm.dataGrid.MultiSelect = false;

                    if (frm.ShowDialog() == DialogResult.OK)
                    {
                        System.Windows.Forms.DataGridViewSelectedRowCollection selectedRows = frm.dataGrid.SelectedRows;
                        Autodesk.Revit.DB.ElementId elementIdForMaterial = null;
                        foreach (System.Windows.Forms.DataGridViewRow row in selectedRows)
                        {
                            // The material id is read from the cell named "CategoryId" of the
                            // first selected row only.
                            elementIdForMaterial = (Autodesk.Revit.DB.ElementId)row.Cells["CategoryId"].Value;
                            break;
                        }
                        if (elementIdForMaterial != null)
                        {
                            foreach (ElementAndParameterInfoList elementToChange in elementsToChange)
                            {
                                try
                                {
                                    // The material is looked up in each element's own document, so
                                    // an element whose document does not contain that id is
                                    // skipped.
                                    Element material = TelveTor.ElementUtils.CollectorUtils.GetElement(elementToChange.Element.Document, elementIdForMaterial);
                                    if (material != null)
                                    {
                                        ParameterInfo paraToProceed = elementToChange.GetParameterFromList(parameterName, StorageType.ElementId);

                                        // An element counts only if its own parameter is writable,
                                        // ElementId-stored, of Material type, and Set returns
                                        // true.
                                        if (paraToProceed != null && parameterInfo.P != null &&
                                            !paraToProceed.IsReadOnly && paraToProceed.StorageType == StorageType.ElementId && paraToProceed.ParameterType == Autodesk.Revit.DB.ParameterType.Material && paraToProceed.P.Set(elementIdForMaterial))
                                        {
                                            proceedElements.Add(elementToChange.Element);
                                        }

                                        // The name is captured once, from the first element whose
                                        // document resolved the material.
                                        if (string.IsNullOrWhiteSpace(selectedMaterialName))
                                        {
                                            selectedMaterialName = material.Name;
                                        }
                                    }
                                }
                                catch { }
                            }
                        }
                    }
                }
            }
            return selectedMaterialName;
        }

        #endregion


        #region ShowData

        /// <summary>
        /// Shows room data using the LessWall wall calculation method.
        /// </summary>
        public void menuItemShowRoomDataLessWall_Click(object sender, EventArgs e)
        {
            ShowRoomsData(WallCalculationMetod.LessWall);
        }

        /// <summary>
        /// Shows room data using the CeilingHeight wall calculation method.
        /// </summary>
        public void menuItemShowRoomsDataByCeilingHeight_Click(object sender, EventArgs e)
        {
            ShowRoomsData(WallCalculationMetod.CeilingHeight);
        }

        /// <summary>
        /// Turns the grid selection into a table of ids. GetRoomsWalls then fills a DataSet with
        /// room curves and may rewrite that id table through its ref argument. A false result
        /// returns without showing anything. Otherwise the RoomCurves table and ids are shown in a
        /// modal form, and the RoomCurves table is removed from the DataSet afterwards.
        /// </summary>
        public void ShowRoomsData(WallCalculationMetod oWallCalculationMetod)
        {
            System.Data.DataTable dt = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetSelectionIds(dataGridView);
            if (dt != null)
            {
                System.Data.DataSet selectedRoomsWallsTable = new System.Data.DataSet();
                if (dt != null)
                {
                    bool finsihed = false;
                    finsihed = RoomWalls.GetRoomsWalls(DocumentHolder.UiApp, ref selectedRoomsWallsTable, ref dt, oWallCalculationMetod);

                    if (!finsihed)
                        return;

                    ZenneNia.Extentions.Common.Controls.RoomData.Forms.FormShowRoomsData frm = new ZenneNia.Extentions.Common.Controls.RoomData.Forms.FormShowRoomsData(selectedRoomsWallsTable.Tables["RoomCurves"], dt, DocumentHolder.UiApp, "MultipleSegmentDataCompact");
                    // The form's transaction handling follows whether this control is hosted
                    // modeless.
                    frm.initTransaction4Modless = this.IsModeless;

                    frm.ShowDialog();
                }

                if (selectedRoomsWallsTable.Tables.Contains("RoomCurves"))
                    selectedRoomsWallsTable.Tables.Remove("RoomCurves");
            }
        }

        #endregion

        #region Calcualte value with formulas



        /// <summary>
        /// Resolves the target parameter and elements from the grid, widening a single element to
        /// all grid rows as in copy-value. GetParameter may replace the element list through ref
        /// and reports whether to use the type. The formula form then runs through the task
        /// executor when the host form is not modal, or is called directly when it is. Any
        /// exception hides the progress display and is shown in a message box.
        /// </summary>
        public void menuItemCalculateValue_Click_WithFormulasPersistance(object sender, System.EventArgs e)
        {
            string parameterName;
            Autodesk.Revit.DB.Parameter parameter;
            List<Element> elements;
            Autodesk.Revit.DB.Category category;

            parameterName = null;
            parameter = null;
            elements = null;
            category = null;

            if (ParameterSelectionUtils.GetParameterNameFrom(dataGridView, DocumentHolder.CurrentProjectDocument, out parameterName, out parameter, out elements, out category))
            {
                if (elements.Count == 1)
                {
                    elements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetGridViewRowsElements(dataGridView);
                }
                if (elements != null)
                {
                    try
                    {
                        Action execute = null;
                        bool useType = true;
                        // Both elements and useType may be changed by this call. useType starts as
                        // true, but the out argument overwrites it.
                        Parameter param = ParameterSelectionUtils.GetParameter(dataGridView, parameterName, ref elements, out useType);

                        TelveTor.ElementExtentions.ParameterInfo paramToCalc = new TelveTor.ElementExtentions.ParameterInfo(param, useType);


                        if (param != null)
                        {
                            // Choosing the path by the host form's Modal flag keeps modal forms
                            // from being routed through the executor.
                            if (!this.FindForm().Modal)
                            {
                                execute = () =>
                                {
                                    CalculateValueWithFormulasForm(category, elements, paramToCalc);
                                };
                                ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(execute, ModelessDomainName);
                            }
                            else
                            {
                                CalculateValueWithFormulasForm(category, elements, paramToCalc);
                            }
                        }
                    }
                    catch (System.Exception exc)
                    {
                        Utilities.ProgressUtilities.Hide();
                        MessageBox.Show(exc.Message, Tallenex.Mui.Localization.GetString("messageBoxCaptionMessage"), MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }
            }
        }

        /// <summary>
        /// Loads any saved formulas for the parameter when the controller holds some, and picks the
        /// formula-check family file for the display unit system. It gathers the category's visible
        /// parameters of the same storage type and shows the formula form. After OK with calculated
        /// elements, the parameter is added to the grid and the values are written. Changed
        /// formulas are saved whether or not the dialog returned OK.
        /// </summary>
        private void CalculateValueWithFormulasForm(Autodesk.Revit.DB.Category category, List<Element> elements, TelveTor.ElementExtentions.ParameterInfo selectedParameterInfo)
        {
            ExecuteUpdater = false;

            ZenneNia.Extentions.CalculateValue.ParameterFormulas parameterFormulasToEdit = null;

            if (FormMultiConfigurationController != null && FormMultiConfigurationController._formulasController != null &&
                FormMultiConfigurationController._formulasController.AvailableFormulasForParameters.Formulas != null &&
                FormMultiConfigurationController._formulasController.AvailableFormulasForParameters.Formulas.Count > 0)
            {
                parameterFormulasToEdit = FormMultiConfigurationController._formulasController.GetFormulasForParameter(selectedParameterInfo);
            }

            //get formula for selected unit system

            string formulaFamily = LibraryLocation;
            // IMPERIAL display units pick the imperial check family, and any other unit system
            // picks the metric one.
            string formulaFamilyFileName = (this.DocumentHolder.DisplayUnitSystem == DisplayUnit.IMPERIAL) ? GlobalConstantsBid.File_I_FormulaCheckFamily : GlobalConstantsBid.File_M_FormulaCheckFamily;
            string pathForFormulaFamily = System.IO.Path.Combine(formulaFamily, formulaFamilyFileName);


            Dictionary<string, ParameterInfo> inventoryParameterData = ZenneNia.Extentions.Common.Controls.SortMark.InstaceTextParametersGetter.GetAllVisibleParametersInfoForCalculateValue(DocumentHolder.CurrentProjectDocument, category,
                                                                                selectedParameterInfo.StorageType, true);




            ZenneNia.Extentions.CalculateValue.CalculateValueWithFormulas calculateValueWithFormulaForm = new ZenneNia.Extentions.CalculateValue.CalculateValueWithFormulas(DocumentHolder.CurrentProjectDocument, inventoryParameterData, elements, selectedParameterInfo, parameterFormulasToEdit);

            try
            {
                // An empty path is passed when the family file does not exist. A failing existence
                // check is ignored.
                calculateValueWithFormulaForm.PathForFormulaCheckFamily = System.IO.File.Exists(pathForFormulaFamily) ? pathForFormulaFamily : string.Empty;
            }
            catch { }


            if (calculateValueWithFormulaForm.ShowDialog() == DialogResult.OK && calculateValueWithFormulaForm.ElementsAfterCalculation != null && calculateValueWithFormulaForm.ElementsAfterCalculation.Count > 0)
            {
                // The parameter is added to the grid's parameter lists first, so the refresh after
                // writing has a column to show it.
                AddToSelectedAndAllParametersIfNotExist(selectedParameterInfo);

                var result = calculateValueWithFormulaForm.SelectedCalculatedValues;
                AssignCalculatedValuesAndRefreshDataGrid(selectedParameterInfo.Name, calculateValueWithFormulaForm.ElementsAfterCalculation, result);
            }

            // Formula changes are stored and saved to the current selected-parameters file
            // independently of the dialog result.
            if (calculateValueWithFormulaForm.UpdateFormulas && FormMultiConfigurationController != null && FormMultiConfigurationController._formulasController != null)
            {
                FormMultiConfigurationController._formulasController.AddUpdateFormulas(calculateValueWithFormulaForm.FormulasForParameter);
                FormMultiConfigurationController.SaveFormulasByCurrentSelectedParametersFile();
            }

            ExecuteUpdater = true;
        }

        #endregion


        /// <summary>
        /// Writes results to elements by position: element i receives result[i], so result must be
        /// at least as long as elements. For example, elements A, B, C with results 10, 20, 30 give
        /// B the value 20. The method commits and refreshes when any write succeeded, and otherwise
        /// calls EndTransaction(true, false), so it closes the transaction on both paths itself.
        /// </summary>
        private void AssignCalculatedValuesAndRefreshDataGrid(string parameterName, List<Element> elements, List<object> result)
        {
            StartTransaction(Tallenex.Mui.Localization.GetString("menuItemCalculateValue"));
            List<Element> proceedElements = new List<Element>();

            int i = 0;
            foreach (Element element in elements)
            {
                // The parameter is looked up by name through GetParameter_InstanceOrType. A
                // missing parameter or a false from SetParameterValue leaves the element out of
                // the refresh.
                Parameter param = ParameterUtils.GetParameter_InstanceOrType(element, parameterName);
                if (param != null && ParameterUtils.SetParameterValue(param, result[i]))
                {
                    proceedElements.Add(element);
                }
                // The index advances even after a failed write, keeping elements and results
                // aligned.
                i = i + 1;
            }
            if (proceedElements != null && proceedElements.Count > 0)
            {
                EndTransaction(false, false);
                RefreshDataLIGHT(proceedElements, new System.Collections.Generic.List<string>(new string[] { parameterName }), false);
            }
            else
            {
                EndTransaction(true, false);
            }
        }

        #region SetZone
        /// <summary>
        /// Defers the set-zone work to the task executor, in the same way as the other menu
        /// commands.
        /// </summary>
        public void menuItemSetZone_Click(object sender, EventArgs e)
        {
            Action execute = () =>
            {
                menuItemSetZone_ClickTask(sender, e);
            };

            ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(execute, ModelessDomainName);

        }
        #endregion
    }
}
