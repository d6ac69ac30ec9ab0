/*
 * A WinForms control that shows element data in a grid bound to a DataTable, next to a tree, and
 * carries out the grid's context-menu commands: copying, selecting a column, deleting rows
 * together with their Revit elements, listing distinct values, filtering, sorting and
 * sort-marking. Commands that change the model are wrapped in an action and run through
 * TaskExecutor under ModelessDomainName. They open a DocumentHolder transaction, commit it with
 * EndTransaction(false) on success, and request a rollback in their finally block. Filtering and
 * sorting commands collect cells or fields from the grid and pass them to FilterAndSortControl,
 * which applies them.
 */
using TelveTor.DebugUtilities;
using Autodesk.Revit.DB;

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using System.Linq;
using Tallenex.Gui;
using Tallenex.Gui.Forms;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Export2Excel;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.SortGrids;
using ZenneNia.Extentions.Common.Controls.SortMark;
using TelveTor.ElementUtils;
using TelveTor.ElementExtentions;
using Autodesk.Revit.UI;
using TelveTor.Utilities;
using TelveTor.Global;
using ZenneNia.Extentions.Utilities;
using ZenneNia.Extentions.BIDGUI.CommandsController;
using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.BIDGUI.BidDataFormMultiConfiguration;
using ZenneNia.Extentions.BIDGUI.ElementViewController;
using ZenneNia.Extentions.BIDGUI.Forms;
using ZenneNia.Extentions.BIDGUI.BidDataFormColoring;
using ZenneNia.Extentions.BIDGUI.Utils;
using Autodesk.Revit.Exceptions;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using Tallenex.Gui.Controls.SearchControl.BackgroundGroupingProgress;
using TelveTor.MepUtils;
using Mui = Tallenex.Mui;

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
  #region Class UcBidData

  public partial class UcBidData : UserControl
  {
    #region Поля и свойства

    private DocumentContainer _docHolder;
    private BidDataHolder _bidDataHolder;

    public event EventHandler BeforeSelectColumns;
    public event EventHandler AfterSelectColumns;
    /// <summary>
    /// Raised inside the delete transaction, before any row or element is collected.
    /// </summary>
    public EventHandler BeforeDelete;
    /// <summary>
    /// Raised from the finally block of the deletion, so it runs once on both success and failure.
    /// </summary>
    public EventHandler AfterDelete;
    public event DataRowChangeEventHandler RowDeleted;
    /// <summary>
    /// Raised only when the deletion reaches its end without an exception, before the progress
    /// window is hidden and the tree is rebuilt.
    /// </summary>
    public EventHandler AfterDeletedAllOfSelected;

    /// <summary>
    /// Filled with every selected cell by menuItemFilterBySelectedData_Click and kept after that
    /// command ends.
    /// </summary>
    private List<DataGridViewCell> selected;

    /// <summary>
    /// Set by menuItemCopy_Click to the copied values ordered by grid row index; reset to an empty
    /// list when copying fails.
    /// </summary>
    private List<object> cellValues;


    /// <summary>
    /// Passed to TaskExecutor so that the delete and sort-mark commands run in the right modal or
    /// modeless context.
    /// </summary>
    public string ModelessDomainName;

    #region Окрашивание 
    public bool performColoring;
    #endregion

    #region Фильтрация и сортировка
    // Класс контроллера элементов управления
    //  фильтрацией и сортировкой элементов области просмотра
    public InternalFilterAndSortControl FilterAndSortControl;
    #endregion

    public BidDataFormInfoPersistance.ElementInfoBidDataController FormContentController;

    public EventHandler BeforeConfigure;
    public EventHandler AfterConfigure;

    // Контрллер для формы множественной конфигурации
    public MultiConfigurationController FormMultiConfigurationController;

    public ElementViewControl _elementViewControl;
    public DynamicSectionBoxCreator _dynamicSectionBoxCreator;

    public ParameterDataManager ParameterData;

    #endregion

    public bool ExecuteUpdater;

    protected bool allowCellValueChanged = true;

    #region Свойства для ускорения выборки

    public bool proceedTreeAfterSelect;
    #endregion

    public bool SetColumnsAutoWidth;

    private Dictionary<TreeNode, List<DataRow>> _treeRows = null;
    /// <summary>
    /// Maps each row bound to the grid to a second row that is deleted with it. Every grid row that
    /// can be deleted needs an entry: a missing key throws, and the whole deletion then goes to its
    /// catch block and is rolled back.
    /// </summary>
    public Dictionary<DataRow, DataRow> _newOldRows = null;

    private List<string> _groupFields = null;

    private bool _allowMultiCategory = false;

    public bool CategoryMultiSelect;

    public string LibraryLocation;

    public CommandsController.BidDataCommandsController CommandsController;

    #region Элементы управления

    private System.ComponentModel.IContainer components;
    public TreeView treeView;
    public DataGridView dataGridView;
    public TableLayoutPanel tableLayoutPanelTree;
    public SplitContainer splitContainerTreeAndDataGridView;
    public TableLayoutPanel tableLayoutPanelGrouping;
    public TableLayoutPanel tableLayoutPanelButtons;
    public TableLayoutPanel tableLayoutPanelLeftSide;
    private TableLayoutPanel tableLayoutPanelBottomStrip;
    private System.Windows.Forms.Label labelSelectedItems;
    private TableLayoutPanel tableLayoutPanelOKCancel;
    private Button buttonOK;
    private Button buttonCancel;
    private Button buttonSelectParameters;
    private Button buttonSelectCategories;
    private Button buttonExport2Excel;
    private Button buttonDrawTable;
    private Button buttonConfigureGrouping;
    public TableLayoutPanel tableLayoutPanelMainControl;
    public TableLayoutPanel tableLayoutPanelDynamic;

    #endregion

    public void StartTransaction(string transactionName)
    {
      // In modal use no transaction is opened here, so callers can use the same start/end pairs in
      // both modes.
      if (IsModeless)
      {
        DocumentHolder.StartTransaction(transactionName, null);
      }
    }

    /// <summary>
    /// The default rollback is true, so a caller has to pass false explicitly to commit; without
    /// IsModeless the call does nothing.
    /// </summary>
    public void EndTransaction(bool rollback = true, bool dispose = false)
    {
      if (IsModeless)
      {
        DocumentHolder.CommitTransaction(rollback, dispose);
      }
    }

    /// <summary>
    /// Unlike the outer transaction, sub-transactions are started and ended whatever the mode.
    /// </summary>
    public void StartSubTransaction()
    {
      DocumentHolder.StartSubTransaction();
    }

    public void EndSubTransaction(bool rollback, bool dispose = false)
    {
      DocumentHolder.CommitSubTransaction(rollback, dispose);
    }

    #region Реализация пунктов меню

    public void menuItemCopyToClipboard_Click(object sender, EventArgs e)
    {
      // The clipboard is cleared first, so an empty selection leaves it empty rather than holding
      // older content.
      Clipboard.Clear();
      if (dataGridView.SelectedCells.Count > 0)
      {
        Clipboard.SetDataObject(dataGridView.GetClipboardContent());
      }
    }

    /// <summary>
    /// Выбирает весь столбец таблице
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    public void menuItemSelectColumn_Click(object sender, EventArgs e)
    {
      if (dataGridView.SelectedCells != null && dataGridView.SelectedCells.Count > 0)
      {
        if (BeforeSelectColumns != null)
        {
          BeforeSelectColumns.Invoke(sender, e);
        }

        // The column comes from the first entry in SelectedCells; when cells in several columns
        // are selected, only that one column is extended to every row.
        int ind = dataGridView.SelectedCells[0].OwningColumn.Index;
        foreach (DataGridViewRow row in dataGridView.Rows)
        {
          row.Cells[ind].Selected = true;
        }

        if (AfterSelectColumns != null)
        {
          AfterSelectColumns.Invoke(sender, e);
        }
      }
    }

    public void menuItemDeleteRows_Click(object sender, EventArgs e)
    {
      // The work is wrapped in an action so TaskExecutor can run it either modally or in the
      // modeless domain.
      System.Action action = () =>
      {
        meuItemDeleteRows_ClickTask(sender, e);
      };

      TaskExecutor.ExecuteTaskModalOrModless(action, ModelessDomainName);
    }

    private void meuItemDeleteRows_ClickTask(object sender, EventArgs e)
    {
      // Only whole selected rows count; a plain cell selection deletes nothing, though the
      // progress window is still hidden at the end.
      if (dataGridView.SelectedRows.Count > 0)
      {
        try
        {
          StartTransaction(sender.ToString());
          if (BeforeDelete != null)
          {
            BeforeDelete.Invoke(sender, e);
          }

          List<DataRow> dataRowForDelete = new List<DataRow>(dataGridView.SelectedRows.Count);

          ElementSet elementSetForDelete = new ElementSet();

          foreach (DataGridViewRow row in dataGridView.SelectedRows)
          {
            dataRowForDelete.Add(((DataRowView)row.DataBoundItem).Row);

            // The hidden element column holds either an Element or an ElementInfoCS; without that
            // column only table rows are removed, and no model element is.
            if (row.DataGridView.Columns.Contains(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid))
            {
              ExtractElementForDelete(elementSetForDelete, row);
            }
          }

          DataTable dataTable = ((DataTable)dataGridView.DataSource);
          Progress.Show(Mui.Localization.GetString("messageBoxCaptionDeletingElements"), true);
          Progress.ProgressMargue();
          int rowC = dataRowForDelete.Count;
          int rowR = dataRowForDelete.Count;
          for (int i = 0; i < dataRowForDelete.Count; i++)
          {
            Progress.SetComment(string.Format(Mui.Localization.GetString("messageDeletingElement"), rowC.ToString(), rowR));
            // The entry is removed from the map before the mapped row is deleted, so the map never
            // points at a deleted row; the bound row itself is deleted right after.
            DataRow row = _newOldRows[dataRowForDelete[i]];
            _newOldRows.Remove(dataRowForDelete[i]);
            row.Delete();
            dataRowForDelete[i].Delete();
          }

          if (elementSetForDelete != null &&
              elementSetForDelete.Size > 0)
          {
            // FilterElementsForDelete is an optional hook that may replace the set of elements,
            // for example to drop some of them, before they are removed from the model.
            if (BidDataHolder.FilterElementsForDelete != null)
            {
              elementSetForDelete = BidDataHolder.FilterElementsForDelete(elementSetForDelete);
            }
            // DeleteElements swallows its own errors, so a failed model deletion does not reach
            // the catch below, and the table rows stay deleted.
            DeleteElements(elementSetForDelete);
          }

          if (AfterDeletedAllOfSelected != null)
          {
            AfterDeletedAllOfSelected.Invoke(sender, e);
          }

          ProgressUtilities.Hide();

          // The tree is rebuilt from the remaining rows before the transaction is committed.
          UpdateTree();

          EndTransaction(false);
        }
        catch (Exception exception)
        {
          // The model changes are undone first, then the table is read anew so that the rows
          // removed before the failure come back, and the user is told.
          EndTransaction(true);
          BidDataHolder.BuildTable(false);
          RefreshView();
          MessageBoxUtilities.ShowTextError(exception.Message);
        }
        finally
        {
          // The finally block always asks for a rollback; on success it runs after the commit
          // above and changes nothing. AfterDelete is raised once, whether or not the deletion
          // succeeded, so that what BeforeDelete stopped starts again.
          EndTransaction(true);
          if (AfterDelete != null)
          {
            AfterDelete.Invoke(sender, e);
          }
        }
      }

      ProgressUtilities.Hide();
    }

    /// <summary>
    /// Метод расширяет коллекции elementSetForDelete и rowForDelete за счет
    /// очередного значения
    /// </summary>
    /// <param name="elementSetForDelete">коллекция удаляемых элементов Revit</param>
    /// <param name="row">строка таблицы BID с данными одного из удаляемых элементов</param>
    protected void ExtractElementForDelete(ElementSet elementSetForDelete, DataGridViewRow row)
    {
      // Each of the two accepted value types is handled separately. Errors from Insert are
      // ignored, so one element that cannot be added does not stop the rest of the selection from
      // being collected.
      if (row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value is Element)
      {
        Element element = row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value as Element;
        try
        {
          elementSetForDelete.Insert(element);
        }
        catch
        {
        }
      }

      if (row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value is ElementInfoCS)
      {
        var elInfo = row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;
        if (elInfo != null && elInfo.Element != null)
        {
          try
          {
            elementSetForDelete.Insert(elInfo.Element);
          }
          catch
          {
          }
        }
      }
    }

    /// <summary>
    /// Does nothing for a null or empty set, and discards any exception thrown while deleting from
    /// the current project document.
    /// </summary>
    protected void DeleteElements(ElementSet elementSetForDelete)
    {
      try
      {
        if (elementSetForDelete != null && elementSetForDelete.Size > 0)
        {
          DocumentUtils.DeleteElement(DocumentHolder.CurrentProjectDocument, elementSetForDelete);
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// Builds a table with one column for each selected grid column and fills each column on its
    /// own from the distinct values of the visible rows, sorted by value. Row i holds the i-th
    /// value of every column, so if column A has 3 distinct values and column B has 5, the table
    /// has 5 rows and A's last two cells stay empty. Cells picked in the dialog are matched back to
    /// the grid and used as a filter.
    /// </summary>
    public void menuItemDistinctValues_Click(object sender, EventArgs e)
    {
      //получаем список ячеек, выбранных в таблице
      var cells = dataGridView.SelectedCells.Cast<DataGridViewCell>().Where(a => a.Selected).Select(x => x.OwningColumn).Distinct();

      //Создадим новую таблицу для отображения в форме
      var table = new DataTable();
      var captions = new Dictionary<string, string>();

      //добавляем выбранные колонки
      foreach (var col in dataGridView.Columns.Cast<DataGridViewColumn>())
      {
        // The Contains check on the table keeps each column name unique, and captions maps each
        // name to the grid header shown in the dialog.
        if (cells.Contains(col) && !table.Columns.Contains(col.Name))
        {
          table.Columns.Add(col.Name, col.ValueType);
          captions.Add(col.Name, col.HeaderText);
        }
      }

      //добавляем для каждой выбранной колонке строки
      foreach (var column in cells)
      {
        var distinct = dataGridView.Rows.Cast<DataGridViewRow>()
          .Where(a => a.Visible)
          .OrderBy(a => a.Cells[column.Name].Value)
          .Select(a => a.Cells[column.Name].Value).Distinct();
        // The same row index is shared across columns, so later columns reuse rows created by
        // earlier ones and add rows only when they have more values.
        var i = 0;
        foreach (var value in distinct)
        {
          DataRow row;
          if (i < table.Rows.Count)
          {
            row = table.Rows[i];
          }
          else
          {
            row = table.NewRow();
            table.Rows.Add(row);
          }
          row[column.Name] = value;
          i++;
        }
      }

      var fr = new DistinctValuesForm(table, captions);
      // Each column gets 120 pixels. The width is applied only if it is above 300 and below this
      // control's width, so 4 columns give 480, while 1 or 2 columns (120 or 240) keep the
      // dialog's default width.
      var currentWidth = table.Columns.Count * 120;
      if (currentWidth < Width && currentWidth > 300)
      {
        fr.Width = (int)currentWidth;
      }
      fr.ShowDialog();
      if (fr.DialogResult == DialogResult.OK)
      {
        var selected = new List<DataGridViewCell>();
        //ищем нужные ячейки
        foreach (var selectedCell in fr.SelectedCells)
        {
          foreach (DataGridViewRow row in dataGridView.Rows)
          {
            // Only the first grid row with an equal value is taken for each picked cell; one cell
            // per value is enough to build the filter.
            if (selectedCell.Value.Equals(row.Cells[selectedCell.OwningColumn.Name].Value))
            {
              selected.Add(row.Cells[selectedCell.OwningColumn.Name]);
              break;
            }
          }
        }

        FilterAndSortControl.RowFilterGrid = FilterAndSortControl.GetDictionary(selected);
        FilterAndSortControl.FilterByCells(selected);
      }
    }

    /// <summary>
    /// Filters the grid down to the elements currently selected in the active Revit view, limited
    /// to the holder's categories. The command does nothing when no categories are set, when the
    /// selection yields no elements, or when any step throws.
    /// </summary>
    public void menuItemFilterSelectedEleemnts_Click(object sender, EventArgs e)
    {
      try
      {
        if (BidDataHolder.CategoriesAreSet())
        {
          if (BidDataHolder.CategoriesId != null && BidDataHolder.CategoriesId.Count > 0)
          {
            var selectedElements = SelectionUtils.GetElementsFromSelection(BidDataHolder.DocumentHolder.ActiveUiDocument, BidDataHolder.CategoriesId);

            if (selectedElements != null && selectedElements.Count > 0)
            {
              List<ElementInfoCS> multySelectedElements = BidDataHolder.ConvertElementsToElementInfo(selectedElements);

              if (multySelectedElements != null && multySelectedElements.Count > 0)
              {
                FilterAndSortControl.ShowSelectedElements(multySelectedElements);
              }
            }
          }
        }
      }
      catch
      {
      }
    }

    public void menuItemFilterBySelectedData_Click(object sender, EventArgs e)
    {
      // The previous list is replaced, so each call filters only by the cells selected now.
      selected = new List<DataGridViewCell>();

      foreach (DataGridViewCell cell in dataGridView.SelectedCells)
      {
        selected.Add(cell);
      }

      FilterAndSortControl.RowFilterGrid = FilterAndSortControl.GetDictionary(selected);
      FilterAndSortControl.FilterByCells(FilterAndSortControl.RowFilterGrid);
    }

    public void menuItemSort_Click(object sender, EventArgs e)
    {
      BidDataSortControler sortGrids = new BidDataSortControler(dataGridView);

      Common.Controls.DataSerializations.ElementFilter ef = null;
      ElementFilterSelected efs = null;

      // GetFilter builds the filter objects from the grid; the dialog edits ef, and the chosen
      // sort fields are read back from ef after OK.
      sortGrids.GetFilter(out ef, out efs);

      try
      {
        // The current cell position is stored so it can be restored after sorting. With no
        // selected cell, the index access throws and both indices become -1, which turns the
        // restore step off.
        FilterAndSortControl.ColumnIndex = dataGridView.SelectedCells[0].ColumnIndex;
        FilterAndSortControl.RowIndex = dataGridView.SelectedCells[0].RowIndex;
      }
      catch
      {
        FilterAndSortControl.ColumnIndex = -1;
        FilterAndSortControl.RowIndex = -1;
      }

      FormSortDgv fr = new FormSortDgv(ef, efs, Mui.Localization.GetString("message052"));
      fr.ShowDialog();

      if (fr.DialogResult == DialogResult.OK)
      {
        try
        {
          List<string> selectedFields = ef.DeserializeSelected().Fields;

          FilterAndSortControl.SortDataGridView(selectedFields);

          if (FilterAndSortControl.ColumnIndex >= 0 && FilterAndSortControl.RowIndex >= 0)
          {
            try
            {
              // The restore reuses the same row and column indices, so after sorting the current
              // cell may sit on a different data row.
              dataGridView.CurrentCell = dataGridView.Rows[FilterAndSortControl.RowIndex].Cells[FilterAndSortControl.ColumnIndex];
            }
            catch
            {
            }
          }
        }
        catch (Exception ex)
        {
          DebugUtils.WriteLine("miSort_Click(object sender, EventArgs e)", ex);
        }
      }
      // The indices are reset on every exit so they do not carry over into a later command.
      FilterAndSortControl.ColumnIndex = -1;
      FilterAndSortControl.RowIndex = -1;
    }

    public void menuItemSortMark_Click(object sender, EventArgs e)
    {
      var action = new System.Action(() =>
      {
        menuItemSortMark_ClickTask(sender, e);
      });

      TaskExecutor.ExecuteTaskModalOrModless(action, ModelessDomainName);
    }

    /// <summary>
    /// Производит разнесение окрестности выбранного элемента на
    /// группы и осуществляет маркирование элементов
    /// </summary>
    public void menuItemSortMark_ClickTask(object sender, EventArgs e)
    {
      try
      {
        // требуемый параметр для сортировки и маркирования
        string _requiredParameter = null;

        List<Element> selectedElements = BidDataUtils.GetSelectedElements(dataGridView);

        // With no selected element or only one, sort-marking applies to the elements of every row
        // in the grid instead.
        if (selectedElements == null || (selectedElements != null && (selectedElements.Count == 0 || selectedElements.Count == 1)))
        {
          selectedElements = BidDataUtils.GetGridViewRowsElements(dataGridView);
        }

        if (selectedElements != null && selectedElements.Count > 0)
        {
          StartTransaction(Mui.Localization.GetString("FormSortMark_TabPageSortMark"));

          List<Category> availableCategories = ExtractAvailableCategoriesFromElements(selectedElements);

          // When every element belongs only to the grid category, all grids known to the holder
          // are sorted, not just the selected ones. The other categories go through the
          // parameter-driven sort-mark below.
          if (availableCategories.Count == 1 &&
            availableCategories[0].Id.IntegerValue == (int)BuiltInCategory.OST_Grids)
          {
            selectedElements = BidDataHolder.GetAllElementsAsElementsForCategory((int)BuiltInCategory.OST_Grids);
            if (selectedElements != null && selectedElements.Count > 0)
            {
              SortGrids.Sort(
                DocumentHolder.CurrentProjectDocument,
                true,
                null,
                selectedElements);

              // Committed right after sorting, before any columns are added or the view is
              // refreshed.
              EndTransaction(false);

              // The label of the datum text parameter replaces the default name when it can be
              // read and is not blank; errors keep the default.
              _requiredParameter = GlobalConstants.ParameterName_Name;
              try
              {
                string _tryGetLabelForName = LabelUtils.GetLabelFor(BuiltInParameter.DATUM_TEXT);
                if (!string.IsNullOrWhiteSpace(_tryGetLabelForName))
                {
                  _requiredParameter = _tryGetLabelForName;
                }
              }
              catch
              {
              }

              bool addedName = AddToSelectedAndAllParametersIfNotExist(_requiredParameter, selectedElements);

              bool addedLevelParameter = AddToSelectedAndAllParametersIfNotExist(ParameterInfo.GetTypeParameterInfo());
              // The refresh covers the name and type columns. The boolean passed in is true when
              // either column had to be added to the grid.
              RefreshDataLIGHT(selectedElements, new List<string>() { _requiredParameter, GlobalConstants.ParameterName_Type }, (addedName || addedLevelParameter));
            }
          }
          else
          {
            Parameter parameterForSortMark = null;
            // Continues only when a parameter for sort-marking is chosen for the elements;
            // otherwise the transaction is left for the finally block to roll back.
            if (ParameterSelectionUtils.GetParameterForSortMark(
                dataGridView,
                DocumentHolder.CurrentProjectDocument,
                ref _requiredParameter,
                ref parameterForSortMark,
                selectedElements))
            {
              List<Element> blackListElements = null;
              // The sort uses the first element's category for the whole list; the elements passed
              // out in blackListElements are the ones refreshed afterwards.
              if (SortMark.Sort(
                DocumentHolder.UiApp,
                selectedElements[0].Category,
                _requiredParameter,
                ref selectedElements,
                out blackListElements,
                LibraryLocation,
                false,
                true))
              {
                bool added = AddToSelectedAndAllParametersIfNotExist(_requiredParameter, blackListElements);

                EndTransaction(false);

                RefreshDataLIGHT(blackListElements, new List<string>() { _requiredParameter }, added);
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
        // Every exit path ends with a rollback request, so an exception or a cancelled parameter
        // choice undoes the opened transaction; exceptions themselves are discarded.
        EndTransaction(true);
      }
      Progress.Hide();
    }

    public void menuItemRemoveFilter_Click(object sender, EventArgs e)
    {
      // Replays the tree's AfterSelect for the current node after setting the reset flag, so the
      // node's rows are shown again without the grid filter.
      TreeViewEventArgs tvea = new TreeViewEventArgs(treeView.SelectedNode);
      FilterAndSortControl._resetRowFilterGrid = true;
      treeView_AfterSelect(sender, tvea);
    }

    public void menuItemCopy_Click(object sender, EventArgs e)
    {
      cellValues = new List<object>();
      // Keyed by row index, so the selection must have at most one cell per row. A second cell in
      // the same row makes Add throw, and the catch leaves cellValues empty.
      Dictionary<int, object> copyCellValues = new Dictionary<int, object>();

      try
      {
        foreach (DataGridViewCell selectedCell in dataGridView.SelectedCells)
        {
          copyCellValues.Add(selectedCell.RowIndex, selectedCell.Value);
        }

        if (copyCellValues != null && copyCellValues.Count > 0)
        {
          // Values are ordered by row index, not by selection order: cells selected in rows 5, 2
          // and 9 are stored in the order 2, 5, 9.
          cellValues.AddRange(
            copyCellValues.OrderBy(a => a.Key).ToDictionary(a => a.Key, a => a.Value).Values);
        }
      }
      catch
      {
        cellValues = new List<object>();
      }
    }
    #endregion
  }
  #endregion
}
