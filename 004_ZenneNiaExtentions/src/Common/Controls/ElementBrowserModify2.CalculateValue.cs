/*
 * Adds the copy-value and calculate-value commands to a grid control that lists Revit elements,
 * one element per row and one parameter per column. Each command asks a shared helper for the
 * target parameter, category and elements from the grid's current selection. It then lets the user
 * pick a source or build values in a dialog, writes the results to the elements' parameters and
 * refreshes the grid. When the hosting form is modeless, the handlers open and commit their own
 * Revit transaction. The formula variant passes its form through TaskExecutor and saves edited
 * formulas through FormMultiConfigurationController. The handlers share the control's uiApp,
 * bidBrowser, _writingCells and ExecuteUpdater.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Controls.SortMark;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Forms;
using ZenneNia.Extentions.Utilities;
using ZenneNia.UnitUtilities;
using ZenneNia.Extentions.CalculateValue;


namespace ZenneNia.Extentions.Common.Controls
{
    public partial class ElementBrowserModify2 : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Copies one column's values into a target parameter for every affected row. For string
        /// targets it takes the grid cell's shown value, and for other targets it takes the source
        /// parameter's stored value. The grid is refreshed once at the end.
        /// </summary>
        public void menuItemCopyValue_ClickCutOpeningTask(object sender, EventArgs e)
        {
            // Only a modeless host gets a transaction from this method. For a modal form, nothing
            // here starts or commits one.
            var Modless = this.FindForm().Modal == false;
            Transaction transaction = null;
            try
            {


                if (Modless)
                {
                    try
                    {
                        // A failure to create or start the transaction is ignored, so the code
                        // below still runs. The later Commit is wrapped in its own try, so a null
                        // or unstarted transaction only makes that Commit throw into an empty
                        // catch.
                        transaction = new Transaction(uiApp.ActiveUIDocument.Document);
                        transaction.Start(Localization.GetString("menuItemCopyValue"));
                    }
                    catch
                    {
                    }
                }


                if (true)
                {
                    var parameterName = (string)null;
                    var elements = (List<Element>)null;
                    var dataGrid = bidBrowser.DataGridView;
                    var instance = false;
                    Autodesk.Revit.DB.Category category = null;
                    // The helper fills instance, category, parameterName and elements from the
                    // grid's current selection. When it returns false, nothing is copied, and the
                    // finally block still commits an open transaction.
                    if (Modify2MenuCommands.CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out instance, ref category, ref parameterName, ref elements, ref dataGrid, uiApp.ActiveUIDocument.Document))
                    {
                        // For an instance parameter, the target name is replaced by the user's
                        // pick from the category's visible, writable text parameters. Cancelling
                        // that picker leaves the name blank, which ends the method just below.
                        if (instance)
                        {
                            Localization.GetString("globalCaptionSelectWhereToCopy");

                            parameterName = InstaceTextParametersGetter.GetAllVisibleNotReadOnlyParameters(uiApp.ActiveUIDocument.Document, category, "", ParameterType.Text, Localization.GetString("globalCaptionSelectWhereToCopy"));
                        }

                        // This return sits inside the outer try, so the finally block still
                        // commits a transaction started above.
                        if (string.IsNullOrWhiteSpace(parameterName))
                        {
                            return;
                        }

                        var dataGridViewRows = GetSelectedRows();
                        var multiSelect = dataGridViewRows.Where(s => s != null).ToList();
                        var singleSelectedRow = dataGridViewRows.FirstOrDefault(s => s != null);

                        // A single element widens the operation to the whole category and to every
                        // grid row. For example, one selected row in a category of 40 elements
                        // gives 40 rows in multiSelect. With more elements, only the selected rows
                        // are written.
                        if (elements.Count == 1)
                        {
                            elements = GetAllElementsAsElementsForCategory(category.Id.IntegerValue);
                            var dataGridViewRowsTmp = GetAllRows();
                            multiSelect = dataGridViewRowsTmp.Where(s => s != null).ToList();
                        }

                        // The first non-null selected row is the reference row. Its element
                        // supplies the target Parameter and the list of possible source columns.
                        var element = GetBoundRow(singleSelectedRow)[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                        var selectedParameter = ParameterUtils.GetParameter(element.Element, parameterName);


                        // Source candidates are the visible columns, other than the element
                        // column, whose header resolves to a parameter on the reference element.
                        // Each pair keeps the parameter's definition name as key and the header
                        // text as value. Columns with no matching parameter are dropped.
                        var dataToCopy = bidBrowser.dataGridView.Columns.Cast<DataGridViewColumn>().Where(s =>
                                s.HeaderText != GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid && s.Visible)
                            .Select(s => new
                            {
                                TextName = s.HeaderText,
                                Parameter =
                                    ParameterUtils.GetParameter(element.Element, s.HeaderText)
                            })
                            .Where(s => s.Parameter != null)
                            .Select(s => new KeyValuePair<string, object>(s.Parameter.Definition.Name, s.TextName)).ToList();

                        // The pairs are passed to PrepareDataTable, and the DefaultView of the
                        // returned table is what the picker dialog shows.
                        var copyBoundData = PrepareDataTable(dataToCopy);

                        string parameterKey = Localization.GetString("globalCaptionParameter");
                        string message = Localization.GetString("globalCaptionSelectToWhatToCopy");

                        // The dialog labels its first column with the parameter-name caption plus
                        // the Text storage type and its second with the parameter caption.
                        // Full-row selection is used, and MultiSelect is turned off so exactly one
                        // source row can be chosen.
                        var formShowData = new FormShowData(copyBoundData.DefaultView, message, DataGridViewSelectionMode.FullRowSelect,
                       new[] { true, false }, new[] { 300 }, new[] { $@"{Localization.GetString("globalCaptionParameterName")} [{ParameterType.Text.ToString()}]", parameterKey });

                        formShowData.ShowDataCellDoubleClick += InstaceTextParametersGetter.FormShowData_CellDoubleClick;
                        formShowData.dataGrid.MultiSelect = false;

                        if (formShowData.ShowDialog() == DialogResult.OK)
                        {
                            // Before any value is written, the target name goes to
                            // AddToAllParametersIfNeeded with only the first element, and then to
                            // AddToSelectedParameters.
                            if (multiSelect.Count != 0)
                            {
                                AddToAllParametersIfNeeded(parameterName, new List<Element> { elements[0] });


                                AddToSelectedParameters(parameterName);
                            }
                            var selectedRows = formShowData.dataGrid.SelectedRows;
                            foreach (DataGridViewRow row in selectedRows)
                            {
                                // The source name comes from the Parameter_Name cell of the chosen
                                // dialog row. It is then used as a column key in each grid row's
                                // Cells.
                                string tmpParameter = row.Cells[GlobalConstantsBid.ColumnName_Parameter_Name].Value.ToString();
                                foreach (var dataGridViewRow in multiSelect)
                                {


                                    Element tmpElement = (GetBoundRow(dataGridViewRow)[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS).Element;
                                    if (selectedParameter != null)
                                    {

                                        try
                                        {
                                            // The target is looked up again by definition name on
                                            // each row's own element, because the Parameter found
                                            // earlier belongs to the reference element only.
                                            Parameter tmpSelectedParameter = ParameterUtils.GetParameter(tmpElement, selectedParameter.Definition.Name);



                                            if (tmpSelectedParameter != null)
                                            {
                                                // A string target receives the grid cell's shown
                                                // text. For example, a Double column shown as 2.50
                                                // is stored as the text "2.50", and a null or DBNull
                                                // cell becomes an empty string through
                                                // Convert.ToString.
                                                if (tmpSelectedParameter.StorageType == StorageType.String)
                                                {
                                                    tmpSelectedParameter.Set(System.Convert.ToString(dataGridViewRow.Cells[tmpParameter].Value));
                                                }
                                                else
                                                {
                                                    // A non-string target receives the source
                                                    // parameter's stored value in the source's storage
                                                    // type, so a Double is copied in Revit internal
                                                    // units rather than as shown. A source with
                                                    // StorageType.None sets nothing, and any exception
                                                    // for this row is caught so the next row is still
                                                    // processed.
                                                    Parameter param = ParameterUtils.GetParameter(tmpElement, tmpParameter);
                                                    switch (param.StorageType)
                                                    {
                                                        case StorageType.Integer:
                                                            tmpSelectedParameter.Set(param.AsInteger());
                                                            break;
                                                        case StorageType.Double:
                                                            tmpSelectedParameter.Set(param.AsDouble());
                                                            break;
                                                        case StorageType.String:
                                                            tmpSelectedParameter.Set(param.AsString());
                                                            break;
                                                        case StorageType.ElementId:
                                                            tmpSelectedParameter.Set(param.AsElementId());
                                                            break;
                                                    }
                                                }
                                            }
                                        }
                                        catch
                                        {
                                        }
                                    }
                                    // The grid cell is updated directly so the table shows the new
                                    // value before the refresh, without writing its shown (rounded)
                                    // value back to the parameter set above. A missing column throws
                                    // and is ignored for that row.
                                    _writingCells = true;
                                    try
                                    {
                                        dataGridViewRow.Cells[selectedParameter.Definition.Name].Value = dataGridViewRow.Cells[tmpParameter].Value;
                                    }
                                    catch
                                    {
                                    }
                                    // The flag is cleared for each row even when the cell write
                                    // failed, because the empty catch lets execution reach this
                                    // line.
                                    _writingCells = false;
                                }
                            }

                            // One refresh after all rows are written redraws the grid for the
                            // target parameter name.
                            RefreshDataLIGHT(parameterName, null);
                        }
                    }
                }
                else
                {
                    var dataGridViewRows = GetSelectedRows();
                    var multiSelect = dataGridViewRows.Where(s => s != null).ToList();
                    var singleSelectedRow = dataGridViewRows.FirstOrDefault(s => s != null);
                    if (singleSelectedRow != null)
                    {
                        var element = GetBoundRow(singleSelectedRow)[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
                        var selectedParameter = ParameterUtils.GetParameter(element.Element, GetSelectedColumns().Single().Name);


                        var dataToCopy = bidBrowser.dataGridView.Columns.Cast<DataGridViewColumn>().Where(s =>
                                s.HeaderText != GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid && s.Visible)
                            .Select(s => new
                            {
                                TextName = s.HeaderText,
                                Parameter =
                                    ParameterUtils.GetParameter(element.Element, s.HeaderText)
                            })
                            .Where(s => s.Parameter != null)
                            .Select(s => new KeyValuePair<string, object>(s.Parameter.Definition.Name, s.TextName)).ToList();



                        var formListSelector = new FormListSelector(dataToCopy);

                        formListSelector.Text = Localization.GetString("SelectParameterForm");

                        if (formListSelector.ShowDialog() == DialogResult.OK)
                        {

                            var selectedParameterNew = formListSelector.SelectedId as Parameter;
                            var parameterName = formListSelector.SelectedText;
                            foreach (var row in multiSelect)
                            {

                                Element tmpElement = (GetBoundRow(singleSelectedRow)[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS).Element;
                                selectedParameter = ParameterUtils.GetParameter(tmpElement, selectedParameter.Definition.Name);


                                if (selectedParameter.StorageType == StorageType.String)
                                {
                                    selectedParameter.Set(System.Convert.ToString(row.Cells[parameterName].Value));
                                }
                                else
                                {
                                    Parameter param = ParameterUtils.GetParameter(tmpElement, selectedParameterNew.Definition.Name);
                                    switch (param.StorageType)
                                    {
                                        case StorageType.Integer:
                                            selectedParameter.Set(param.AsInteger());
                                            break;
                                        case StorageType.Double:
                                            selectedParameter.Set(param.AsDouble());
                                            break;
                                        case StorageType.String:
                                            selectedParameter.Set(param.AsString());
                                            break;
                                        case StorageType.ElementId:
                                            selectedParameter.Set(param.AsElementId());
                                            break;
                                    }
                                }

                                row.Cells[selectedParameter.Definition.Name].Value = row.Cells[parameterName].Value;
                            }
                        }
                    }
                }

            }
            catch
            {

            }
            finally
            {
                // Commit runs after normal completion, after the early return and after any
                // exception swallowed by the outer catch. When no transaction was created, the
                // resulting exception is ignored here.
                try
                {

                    if (Modless)
                    {
                        transaction.Commit();
                    }
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// Resolves the target parameter the same way as the copy command. It then finds that
        /// parameter on the first element, or on that element's type, and passes the work to
        /// CalculateValueStandardForm inside the same optional transaction.
        /// </summary>
        private void miCalculateValue_Click_NEW(object sender, EventArgs e)
        {
            var Modless = this.FindForm().Modal == false;
            Transaction transaction = null;
            try
            {


                if (Modless)
                {



                    try
                    {
                        transaction = new Transaction(uiApp.ActiveUIDocument.Document);
                        transaction.Start(Localization.GetString("menuItemCalculateValue"));
                    }
                    catch
                    {
                    }
                }



                var parameterName = (string)null;
                var elements = (List<Element>)null;
                var dataGrid = bidBrowser.DataGridView;
                var instance = false;
                Autodesk.Revit.DB.Category category = null;
                if (Modify2MenuCommands.CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out instance, ref category, ref parameterName, ref elements, ref dataGrid, uiApp.ActiveUIDocument.Document))
                {
                    if (instance)
                    {
                        parameterName = InstaceTextParametersGetter.GetAllVisibleNotReadOnlyParameters(uiApp.ActiveUIDocument.Document, category, "", ParameterType.Text, Localization.GetString("SelectParameterForm"));
                    }

                    // A blank name, for example from a cancelled picker, returns before any
                    // parameter is read. The finally block still commits a started transaction.
                    if (string.IsNullOrWhiteSpace(parameterName))
                    {
                        return;
                    }

                    // As in the copy command, one element means the values are calculated for
                    // every element of its category.
                    if (elements.Count == 1)
                    {
                        elements = GetAllElementsAsElementsForCategory(category.Id.IntegerValue);

                    }


                    if (elements != null)
                    {
                        try
                        {
                            // The first element is the reference. The parameter is looked up on
                            // the instance first and, failing that, on the element returned by
                            // GetObjectTypeAsElement.
                            var element = elements[0];
                            var selectedParameter = ParameterUtils.GetParameter(element, parameterName);
                            var selectedParameterOriginal = ParameterUtils.GetParameter(element, parameterName);

                            var tmpInstance = ElementInfoUtils.GetObjectTypeAsElement(element, null);


                            if (selectedParameter == null && tmpInstance != null)
                            {
                                selectedParameter = ParameterUtils.GetParameter(tmpInstance, parameterName);
                                selectedParameterOriginal = ParameterUtils.GetParameter(tmpInstance, parameterName);
                            }

                            if (tmpInstance != null)
                            {
                                try
                                {
                                    if (ParameterUtils.GetParameter(tmpInstance, parameterName) != null)
                                    {
                                        var tmpStorageTypeOrigin = ParameterUtils.GetParameter(tmpInstance, parameterName).StorageType;
                                        var tmpStorageType = ParameterUtils.GetParameter(tmpInstance, parameterName).StorageType;
                                    }
                                }
                                catch
                                {
                                }
                            }

                            // When neither the instance nor its type has the parameter, no dialog
                            // opens and the handler just commits and returns.
                            if (selectedParameter != null)
                            {
                                CalculateValueStandardForm(parameterName, category, elements, element, selectedParameterOriginal, selectedParameter);
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any progress display is hidden before the exception text is shown in
                            // a message box with a hand icon. The outer finally block still runs
                            // afterwards.
                            ProgressUtilities.Hide();
                            var value = ex.Message;
                            MessageBox.Show(value, Localization.GetString("messageBoxCaptionMessage"),
                                MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }



                }
            }
            catch
            {

            }
            finally
            {
                try
                {
                    if (Modless)
                    {
                        transaction.Commit();
                    }
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// Builds a value matrix with one inner list per candidate parameter and one entry per
        /// element, in the order of elements. For example, 3 candidates and 5 elements give 3 lists
        /// of 5 values. Only parameters matching the target's storage type are offered.
        /// </summary>
        private void CalculateValueStandardForm(string parameterName, Autodesk.Revit.DB.Category category, List<Element> elements,
            Element element, Parameter selectedParameterOriginal, Parameter selectedParameter)
        {
            var tmpValues = new List<List<object>>();
            var listInstanceParameters = new List<KeyValuePair<string, object>>();

            // The category from the grid helper is preferred. When it is null, the reference
            // element's own category decides which parameters are listed.
            if (category != null)
            {
                listInstanceParameters = InstaceTextParametersGetter.GetAllVisibleInstanceParametersCalculateValue(uiApp.ActiveUIDocument.Document, category, selectedParameterOriginal.StorageType);
            }
            else
            {
                listInstanceParameters = InstaceTextParametersGetter.GetAllVisibleInstanceParametersCalculateValue(uiApp.ActiveUIDocument.Document, element.Category, selectedParameterOriginal.StorageType);
            }

            object tmpValue = null;
            for (int i = 0; i <= listInstanceParameters.Count - 1; i++)
            {
                var tmpValuesList = new List<object>();
                foreach (var item in elements)
                {
                    tmpValue = null;
                    // Each element's value is taken from the instance parameter when there is one.
                    // Otherwise it comes from the parameter on the element's type.
                    selectedParameter = ParameterUtils.GetParameter(item, listInstanceParameters[i].Key);
                    if (selectedParameter == null)
                    {
                        var tmpInstance = ElementInfoUtils.GetObjectTypeAsElement(item, null);
                        selectedParameter = ParameterUtils.GetParameter(tmpInstance, listInstanceParameters[i].Key);
                    }

                    if (selectedParameter != null)
                    {
                        // Doubles are converted out of Revit internal units, with rounding, by
                        // MyUnit.CovertFromApiWithRounding. Other storage types use
                        // ParameterUtils.GetParameterValue.
                        if (selectedParameter.StorageType == StorageType.Double)
                        {
                            tmpValue = MyUnit.CovertFromApiWithRounding(selectedParameter);
                        }
                        else
                        {
                            tmpValue = ParameterUtils.GetParameterValue(selectedParameter);
                        }
                    }

                    // A missing parameter or a null value becomes DBNull.Value, so every inner
                    // list keeps exactly one slot per element and the dialog's columns stay
                    // aligned with elements.
                    if (tmpValue == null)
                    {
                        tmpValue = DBNull.Value;
                    }

                    tmpValuesList.Add(tmpValue);
                }
                tmpValues.Add(tmpValuesList);
            }



            // On OK, the target is registered through AddToAllParametersIfNeeded and
            // AddToSelectedParameters using the reference element. SelectedCalculatedValues is
            // then written back by position onto elements.
            CalculateValue.CalculateValue calculateValue = new CalculateValue.CalculateValue(listInstanceParameters, tmpValues, selectedParameterOriginal.StorageType);

            if (calculateValue.ShowDialog() == DialogResult.OK)
            {
                AddToAllParametersIfNeeded(parameterName, new List<Element> { element });


                AddToSelectedParameters(parameterName);



                List<object> result = calculateValue.SelectedCalculatedValues;
                AssignCalculatedValuesAndRefreshDataGrid(parameterName, elements, result);
            }
        }

        /// <summary>
        /// Resolves the target and the reference element the same way as the standard command and
        /// also records whether the parameter lives on the instance or on its type. It then opens
        /// CalculateValueWithFormulasForm, directly when the host form is modal and through
        /// TaskExecutor when it is modeless. This handler opens no transaction itself.
        /// </summary>
        private void miCalculateValue_Click_WithFormulasPersistance(object sender, EventArgs e)
        {

            string parameterName;
            List<Element> elements;
            System.Windows.Forms.DataGridView dataGrid;
            bool instance;
            Autodesk.Revit.DB.Category category;
            parameterName = null;
            elements = null;
            dataGrid = this.bidBrowser.DataGridView;
            instance = false;
            category = null;
            if ((Modify2MenuCommands.CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out instance, ref category, ref parameterName, ref elements, ref dataGrid, this.uiApp.ActiveUIDocument.Document) == true))
            {
                if ((instance == true))
                {
                    Localization.GetString("globalCaptionSelectWhereToCopy");
                    parameterName = InstaceTextParametersGetter.GetAllVisibleNotReadOnlyParameters(this.uiApp.ActiveUIDocument.Document, category, "", ParameterType.Text, Localization.GetString("SelectParameterForm"));
                }

                if ((string.IsNullOrWhiteSpace(parameterName) == true))
                {
                    // With no target name there is nothing to calculate, and since this handler
                    // starts no transaction, nothing is left open.
                    return;
                }

                if ((elements.Count == 1))
                {
                    elements = this.GetAllElementsAsElementsForCategory(category.Id.IntegerValue);
                }

                if ((elements != null))
                {
                    try
                    {

                        Action actionAfterFormClosed = null;
                        var element = elements [0];
                        var selectedParameter = ParameterUtils.GetParameter(element, parameterName);

                        var selectedParameterOriginal = ParameterUtils.GetParameter(element, parameterName);

                        Element tmpInstance = ElementInfoUtils.GetObjectTypeAsElement(element, null);

                        // The flag stays true unless the parameter is missing on the instance and
                        // found on its type. If it is found on neither, selectedParameter stays
                        // null and no form is opened.
                        bool selectedParameterIsInstance = true;

                        if ((selectedParameter == null) && (tmpInstance != null))
                        {
                            selectedParameter = ParameterUtils.GetParameter(tmpInstance, parameterName);
                            selectedParameterOriginal = ParameterUtils.GetParameter(tmpInstance, parameterName);

                            if (selectedParameterOriginal != null)
                            {
                                selectedParameterIsInstance = false;
                            }
                        }

                        if ((tmpInstance != null))
                        {
                            try
                            {
                                Parameter parameter = ParameterUtils.GetParameter(tmpInstance, parameterName);

                                if ((parameter != null))
                                {
                                    StorageType tmpStorageTypeOrigin = ParameterUtils.GetParameter(tmpInstance, parameterName).StorageType;
                                    StorageType tmpStorageType = ParameterUtils.GetParameter(tmpInstance, parameterName).StorageType;
                                }
                            }

                            catch
                            {
                            }
                        }

                        if ((selectedParameter != null))
                        {
                            // For a modeless host, the form call is wrapped in a delegate for
                            // TaskExecutor.ExecuteTaskModalOrModless. The delegate captures
                            // category, elements, element, selectedParameter and the instance flag
                            // as they are at this point.
                            if(!this.FindForm().Modal)
                            {
                                if (actionAfterFormClosed == null)
                                {
                                    actionAfterFormClosed = delegate { CalculateValueWithFormulasForm(category, elements, element, selectedParameter,selectedParameterIsInstance); };
                                }
                                TaskExecutor.ExecuteTaskModalOrModless(actionAfterFormClosed);    
                            }
                            else
                            {
                                CalculateValueWithFormulasForm(category, elements, element, selectedParameter,selectedParameterIsInstance);  
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProgressUtilities.Hide();
                        string messege = ex.Message;
                        MessageBox.Show(messege, Localization.GetString("messageBoxCaptionMessage"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
            }
        }

        /// <summary>
        /// Opens the formula dialog for the target, seeded with any stored formulas for that
        /// parameter. On OK it writes the calculated values to the elements the dialog returns, and
        /// it saves edited formulas whenever the dialog reports UpdateFormulas.
        /// </summary>
        private void CalculateValueWithFormulasForm(Autodesk.Revit.DB.Category category, List<Element> elements,
            Element element, Parameter selectedParameter, bool selectedParameterIsInstance)
        {
            ParameterFormulas parameterFormulas = null;
            var parameterInfo = new ParameterInfo(selectedParameter, selectedParameterIsInstance);

            // Stored formulas are looked up only when the configuration controller and its
            // formulas controller exist and at least one formula is loaded. Otherwise
            // parameterFormulas stays null when the dialog is built.
            if (FormMultiConfigurationController != null && FormMultiConfigurationController._formulasController != null && FormMultiConfigurationController._formulasController.AvailableFormulasForParameters.Formulas != null
                && FormMultiConfigurationController._formulasController.AvailableFormulasForParameters.Formulas.Count > 0)
            {
                parameterFormulas = FormMultiConfigurationController._formulasController.GetFormulasForParameter(parameterInfo);
            }

            string pathtoFormulacCecker;
            // The document's display unit system picks the metric or the imperial formula-check
            // family file under BidLibraryLocation.
            if (uiApp.ActiveUIDocument.Document.DisplayUnitSystem == DisplayUnit.METRIC)
            {
                pathtoFormulacCecker = Path.Combine(this.BidLibraryLocation,
                    GlobalConstantsBid.File_M_FormulaCheckFamily);
            }
            else
            {
                pathtoFormulacCecker = Path.Combine(this.BidLibraryLocation,
                    GlobalConstantsBid.File_I_FormulaCheckFamily);
            }




            var tmpValues = new List<List<object>>();
            var tmpDictionary = new Dictionary<string, ParameterInfo>();
            // Candidates are all visible parameters whose storage type matches the target. Without
            // a category, the reference element's category is used, as in the standard form.
            if (category != null)
            {
                tmpDictionary = InstaceTextParametersGetter.GetAllVisibleParametersInfoForCalculateValue(uiApp.ActiveUIDocument.Document, category, selectedParameter.StorageType);
            }
            else
            {
                tmpDictionary = InstaceTextParametersGetter.GetAllVisibleParametersInfoForCalculateValue(uiApp.ActiveUIDocument.Document, element.Category, selectedParameter.StorageType);
            }

            var calculateValue =
                new CalculateValueWithFormulas(uiApp.ActiveUIDocument.Document, tmpDictionary, elements,parameterInfo, parameterFormulas);



            {
                var withBlock = calculateValue;
                try
                {
                    // The check-family path is passed only when the file exists, and an empty
                    // string otherwise. Any exception from setting the path is ignored.
                    withBlock.PathForFormulaCheckFamily = File.Exists(pathtoFormulacCecker)
                        ? pathtoFormulacCecker
                        : string.Empty;
                }
                catch
                {
                }
            }

            if (calculateValue.ShowDialog() == DialogResult.OK)
            {
                {
                    // Values are written only when the dialog returns at least one element. The
                    // values go to ElementsAfterCalculation, not to the elements passed in, and
                    // SelectedCalculatedValues is matched to them by position.
                    if (calculateValue.ElementsAfterCalculation != null && calculateValue.ElementsAfterCalculation.Count > 0)
                    {
                        List<object> result = calculateValue.SelectedCalculatedValues;

                        // ExecuteUpdater is cleared for the duration of the writes and set back to
                        // true once they finish.
                        ExecuteUpdater = false;
                        var transaction = (Transaction)null;
                        // The modeless path reaches this method through TaskExecutor with no open
                        // transaction, so one is started here. It is committed and disposed only
                        // if it is still in the Started state.
                        if (!this.FindForm().Modal)
                        {
                            transaction = new Transaction(uiApp.ActiveUIDocument.Document);
                            transaction.Start(Localization.GetString("menuItemCalculateValue"));    
                        }

                        AssignCalculatedValuesAndRefreshDataGrid(selectedParameter.Definition.Name, calculateValue.ElementsAfterCalculation, result);



                        if (transaction != null && transaction.GetStatus() == TransactionStatus.Started)
                        {
                            transaction.Commit();
                            transaction.Dispose();
                        }
                        ExecuteUpdater = true;
                    }
                }
            }

            // Formulas are saved whenever the dialog reports UpdateFormulas, even when it was not
            // closed with OK. They are saved through the controller's AddUpdateFormulas and then
            // SaveFormulasByCurrentSelectedParametersFile.
            if (calculateValue.UpdateFormulas)
            {
                if (this.FormMultiConfigurationController != null && this.FormMultiConfigurationController._formulasController != null)
                {

                    this.FormMultiConfigurationController._formulasController.AddUpdateFormulas(
                                  calculateValue.FormulasForParameter);
                    this.FormMultiConfigurationController.SaveFormulasByCurrentSelectedParametersFile();
                }
            }
        }

        /// <summary>
        /// Writes result[i] to elements[i], looking on the instance first and then on its type. The
        /// index advances even when an element has neither, so results stay aligned. For example,
        /// with elements A, B and C, where B lacks the parameter, A gets result[0], B is skipped
        /// and C gets result[2].
        /// </summary>
        private void AssignCalculatedValuesAndRefreshDataGrid(string parameterName, List<Element> elements, List<object> result)
        {
            var tmpIndex = 0;
            foreach (var element in elements)
            {
                Parameter p = ParameterUtils.GetParameter(element, parameterName);
                // The cast to object makes this a plain reference check against null.
                if ((object)p == null)
                {
                    var tmpType = ElementInfoUtils.GetObjectTypeAsElement(element, null);
                    if (tmpType != null)
                    {
                        p = ParameterUtils.GetParameter(tmpType, parameterName);
                    }
                }
                if((object)p != null)
                {
                    ParameterUtils.SetParameterValue(p, result[tmpIndex]);
                }

                tmpIndex++;
            }

            // The grid is refreshed once for the written parameter after all elements have been
            // updated.
            RefreshDataLIGHT(parameterName, null);
        }
    }
}
