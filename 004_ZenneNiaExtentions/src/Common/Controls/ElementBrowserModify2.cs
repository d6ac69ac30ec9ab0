/*
 * Copies one parameter's values into another parameter across rows of the element browser grid,
 * and writes the changes to the Revit model. The copy handler first gets the category, parameter
 * name and source elements from the grid through a helper. It can then ask the user for a target
 * text parameter, and it always asks which visible column parameter of the source element to copy
 * from. For each target row it writes the value into the row's element, mirrors it into the grid
 * cell and then refreshes the grid. When the host form is modeless, all of this runs inside the
 * handler's own transaction; a second handler passes a separate task to an executor.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using TelveTor.ElementUtils;
using TelveTor.ElementExtentions;
using TelveTor.MepUtils;
using TelveTor.Utilities;
using TelveTor.Geometry;
using TelveTor.DebugUtilities;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Electrical;
using System.Text;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;
using System.Data;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Common.Controls.Modify2;
using ZenneNia.Extentions.Common.Controls.SortMark;
using Tallenex.Mui;
using ZenneNia.Extentions.Forms;

namespace ZenneNia.Extentions.Common.Controls
{
    public partial class ElementBrowserModify2 : UserControl
    {
        public bool MultiSelect;

        /// <summary>
        /// Supplies the active document for the transaction, the helper call, the parameter picker
        /// and the linked-element check.
        /// </summary>
        public UIApplication uiApp;

        /// <summary>
        /// Supplies the grid that is passed to the data helper and whose visible columns fill the
        /// source-parameter dialog.
        /// </summary>
        public BidBrowserModify2 bidBrowser;

        public ToolStripMenuItem menuItemCopyValue;

        /// <summary>
        /// Эта функция запускает таск
        /// 
        /// This function executes task
        /// </summary>
        public void menuItemCopyValue_ClickTask(object sender, EventArgs e)
        {
            // The handler creates, rolls back or commits its own transaction only when the owning
            // form is not modal. In modal mode it makes no transaction calls.
            Boolean _ifNotModal = !FindForm().Modal;

            Transaction _t = null;

            try
            {
                if (_ifNotModal)
                {
                    // Any exception from creating or starting the transaction is swallowed, and
                    // the handler carries on without stopping.
                    try
                    {
                        _t = new Transaction(uiApp.ActiveUIDocument.Document);
                        _t.Start(Localization.GetString("menuItemCopyValue"));
                    }
                    catch
                    {
                    }
                }

                string _parameterName = null;
                List<Element> _sourceElements = null;
                DataGridView _dataGridView = bidBrowser.DataGridView;
                Boolean _mark = false;
                Category _category = null;

                // The helper fills the mark flag, category, parameter name and source elements,
                // and may replace the grid reference. A false result skips all the work, but the
                // finally block still attempts a commit when modeless.
                if (ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(
                    out _mark
                    , ref _category
                    , ref _parameterName
                    , ref _sourceElements
                    , ref _dataGridView
                    , uiApp.ActiveUIDocument.Document
                    , true
                    ))
                {
                    Element _sourceElement = null;
                    Autodesk.Revit.DB.Parameter _selectedParameter = null;

                    // When the mark flag is set, the user picks a visible, writable text parameter
                    // of the category. That name replaces the one the helper returned.
                    if (_mark)
                    {
                        string _caption = Localization.GetString("globalCaptionSelectWhereToCopy");
                        _parameterName = ZenneNia.Extentions.Common.Controls.SortMark.InstaceTextParametersGetter.GetAllVisibleNotReadOnlyParameters(
                            uiApp.ActiveUIDocument.Document
                            , _category
                            , ""
                            , ParameterType.Text
                            , _caption);
                    }

                    // An empty or whitespace name, such as from a cancelled picker, rolls back the
                    // transaction and leaves. The finally block still runs after this return.
                    if (string.IsNullOrWhiteSpace(_parameterName))
                    {
                        if (_ifNotModal)
                        {
                            try
                            {
                                _t.RollBack();
                            }
                            catch
                            {
                            }
                        }

                        return; // ------------------------- >>
                    }

                    List<DataGridViewRow> _selectedRows = GetSelectedRows();
                    List<DataGridViewRow> _rows = _selectedRows.Where(s => s.Visible == true).ToList();
                    // The source row is the first visible selected row, or null when no visible
                    // row is selected.
                    DataGridViewRow _sourceRow = _rows.FirstOrDefault();

                    // With only one source element, the scope widens to every element of the
                    // category and every visible grid row. For example, one selected row among 40
                    // visible rows makes all 40 rows targets.
                    if (_sourceElements.Count == 1)
                    {
                        _sourceElements = GetAllElementsAsElementsForCategory(_category.Id.IntegerValue);
                        _rows = GetAllRows().Where(s => s.Visible == true).ToList();
                    }


                    // Each row's element is read from the hidden element-info field of its bound
                    // data row.
                    _sourceElement = ((ElementInfoCS)GetBoundRow(_sourceRow)[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid]).Element;

                    // This lookup on the source element decides the target name used later. If it
                    // returns null, the raw name chosen above is used instead.
                    _selectedParameter = ParameterUtils.GetParameter(_sourceElement, _parameterName);

                    // Lists the visible columns that resolve to a parameter on the source element.
                    // The key reads "column name [storage type]<tab> value string", and the value
                    // is the Parameter object itself.
                    List<KeyValuePair<string, object>> _listForForm = bidBrowser.dataGridView.Columns
                    .Cast<DataGridViewColumn>()
                    .Where(c => c.Visible == true)
                    .Select(c => new
                    {
                        Column = c
                        ,
                        Parameter = ParameterUtils.GetParameter(_sourceElement, c.Name, "")
                    })
                    .Where(c => c.Parameter != null)
                    .Select(c => new
                        KeyValuePair<string, object>(
                            string.Format("{0} [{1}]\t {2}", c.Column.Name, c.Parameter.StorageType.ToString(), c.Parameter.AsValueString()), c.Parameter))
                    .ToList();

                    // The key/value pairs become a table, whose default view feeds the picker
                    // dialog.
                    DataTable _dt = PrepareDataTable(_listForForm);

                    String _caption2 = Localization.GetString("globalCaptionParameter");
                    String _caption3 = Localization.GetString("globalCaptionSelectToWhatToCopy");

                    var _mydata = new FormShowData(
                        _dt.DefaultView
                        , _caption3
                        , DataGridViewSelectionMode.FullRowSelect
                        , new Boolean[] { true, false }
                        , new Int32[] { 300 }
                        , new string[] { Localization.GetString("globalCaptionParameterName") + " [" + ParameterType.Text.ToString() + "]", _caption2 });

                    // Double-click handling is borrowed from the text-parameter picker.
                    _mydata.ShowDataCellDoubleClick += ZenneNia.Extentions.Common.Controls.SortMark.InstaceTextParametersGetter.FormShowData_CellDoubleClick;

                    // Single selection means at most one source parameter is copied for each
                    // dialog run.
                    _mydata.dataGrid.MultiSelect = false;

                    if (_mydata.ShowDialog() == DialogResult.OK)
                    {
                        // Before copying, the target name is registered through
                        // AddToAllParametersIfNeeded using the first target row's element, and is
                        // added to the selected parameters.
                        if (_rows.Count != 0)
                        {
                            string _newParameterName = _parameterName;
                            _sourceElements = new List<Element>();
                            _sourceElements.Add(((ElementInfoCS)GetBoundRow(_rows[0])[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid]).Element);
                            this.AddToAllParametersIfNeeded(_newParameterName, _sourceElements);
                            this.AddToSelectedParameters(_parameterName);
                        }

                        DataGridViewSelectedRowCollection _selectedRows2 = _mydata.dataGrid.SelectedRows;
                        // The target name comes from the source element's definition when it
                        // resolved, otherwise from the chosen name.
                        string _selectedParameterName = _selectedParameter != null ? _selectedParameter.Definition.Name : _parameterName;

                        foreach (DataGridViewRow _oneSelectedRow in _selectedRows2)
                        {
                            // The name indexes the source grid column. The Parameter object
                            // belongs to the source element, and only its definition name is
                            // reused for each target element.
                            string _oldParameterName = _oneSelectedRow.Cells[GlobalConstantsBid.ColumnName_Parameter_Name].Value.ToString();
                            Autodesk.Revit.DB.Parameter _oldParameter = _oneSelectedRow.Cells[GlobalConstantsBid.ColumnName_Parameter].Value as Autodesk.Revit.DB.Parameter;
                            foreach (DataGridViewRow _oneRow in _rows)
                            {

                                Element _oneOtherRowElement = ((ElementInfoCS)GetBoundRow(_oneRow)[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid]).Element;

                                try
                                {
                                    // Null elements and elements from linked documents are
                                    // skipped, so only elements of the active document are
                                    // written.
                                    if (_oneOtherRowElement == null || TelveTor.ElementUtils.DocumentUtils.IsElementLinked(_oneOtherRowElement, uiApp.ActiveUIDocument.Document))
                                    {
                                        continue; // ---------------------- >>
                                    }

                                    _selectedParameter = ParameterUtils.GetParameter(_oneOtherRowElement, _selectedParameterName);

                                    // A string target takes the displayed grid cell of the source
                                    // column rather than the model value, with DBNull becoming
                                    // empty text. A cell showing "1200" is stored as the text
                                    // "1200".
                                    if (_selectedParameter.StorageType == StorageType.String)
                                    {
                                        _selectedParameter.Set(Convert.ToString(_oneRow.Cells[_oldParameterName].Value is DBNull ? string.Empty : _oneRow.Cells[_oldParameterName].Value));
                                    }
                                    else
                                    {
                                        // For non-string targets, the source parameter is read
                                        // from the same target element, and its own storage type
                                        // selects the Set overload. Any exception for a row is
                                        // swallowed by the outer catch, so later rows are still
                                        // processed.
                                        Autodesk.Revit.DB.Parameter _otherParameter = ParameterUtils.GetParameter(_oneOtherRowElement, _oldParameter.Definition.Name);

                                        switch (_otherParameter.StorageType)
                                        {
                                            case StorageType.Integer:
                                                _selectedParameter.Set(_otherParameter.AsInteger());
                                                break;
                                            case StorageType.Double:
                                                _selectedParameter.Set(_otherParameter.AsDouble());
                                                break;
                                            case StorageType.String:
                                                _selectedParameter.Set(_otherParameter.AsString());
                                                break;
                                            case StorageType.ElementId:
                                                _selectedParameter.Set(_otherParameter.AsElementId());
                                                break;
                                            // Parameters with no storage type copy nothing.
                                            default:
                                                break;
                                        }
                                    }

                                    try
                                    {
                                        // The target grid cell mirrors the source cell so the grid
                                        // matches the model. A missing target column throws here,
                                        // and that exception is ignored.
                                        _oneRow.Cells[_selectedParameter.Definition.Name].Value = _oneRow.Cells[_oldParameterName].Value;
                                    }
                                    catch
                                    {
                                    }
                                }
                                catch
                                {
                                }
                            }
                        }

                        // The grid is refreshed once, after every row has been written.
                        this.RefreshDataLIGHT(_parameterName, null, true, true, false);
                    }
                }
            }
            catch
            {
            }
            finally
            {
                // In modeless mode a commit is attempted on every exit path, and its errors are
                // swallowed.
                if (_ifNotModal)
                {
                    try
                    {
                        _t.Commit();
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Эта функция запускает компанду как задачу
        /// в модальном или немодальном режиме
        /// 
        /// This function executes the task in modal or modeless mode
        /// </summary>
        public void menuItemCopyValue_ClickCutOpening(object sender, EventArgs e)
        {
            // The cut-opening task is wrapped in a lambda that keeps the original sender and event
            // arguments, and the executor chooses modal or modeless execution.
            ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(
                () => this.menuItemCopyValue_ClickCutOpeningTask(sender, e));
        }
    }
}
