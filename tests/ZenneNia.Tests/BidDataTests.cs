/*
 * Tests drive the BID data browser through its ribbon commands. Each test opens an XML model
 * fixture with a chosen selection, starts the modal or modeless command, and then checks the tree,
 * the grid, files on disk or the model itself. The modal command's Run only returns once its form
 * closes, so the test registers dialog answers beforehand with Answer or AnswerOther. An exception
 * inside an answer is kept in failure and rethrown by RunModal after the command returns. The
 * constructor points the settings and library folders into a per-instance temp folder; Dispose
 * closes leftover browsers, restores the settings folder and deletes that folder.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.BIDGUI.Forms;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>The BID data browser as its ribbon commands start it, over browser.xml (walls, doors, windows on two levels).</summary>
  [Collection("Dialogs")]
  public class BidDataTests : IDisposable
  {
    /// <summary>
    /// Element ids from browser.xml, passed as the selection in tests that expect all eight marks
    /// in the grid.
    /// </summary>
    private static readonly int[] All = { 701, 702, 703, 901, 902, 911, 912, 913 };
    /// <summary>
    /// The Guid in "N" format (32 hex digits, no hyphens) keeps each test instance's folder apart,
    /// because xUnit makes a fresh instance per test.
    /// </summary>
    private readonly string folder = Path.Combine(Path.GetTempPath(), "calc-biddata-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Field initializers run before the constructor body, so this captures the folder as it was
    /// before the constructor replaces it.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    /// <summary>
    /// Nothing is created here; a test that needs the folder on disk creates it itself, as the
    /// Excel export test does.
    /// </summary>
    public BidDataTests()
    {
      ApplicationData.Folder = Path.Combine(folder, "settings");
      AddinSettings.LibraryPath = Path.Combine(folder, "Library");
    }

    public void Dispose()
    {
      // ToList takes a snapshot, because closing a form removes it from OpenForms and enumerating
      // the live collection would then throw.
      foreach (FormBidData form in Application.OpenForms.OfType<FormBidData>().ToList())
        form.Close();
      ApplicationData.Folder = savedFolder;
      // The library path is reset to null rather than restored to its earlier value.
      AddinSettings.LibraryPath = null;
      // Directory.Delete throws when the directory is missing, which happens when no test step
      // wrote anything; true deletes recursively.
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }

    private static Result Run(IExternalCommand command, UIApplication application)
    {
      // The command may write an error text into message, which is discarded; only the Result
      // reaches the test.
      string message = "";
      return command.Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    /// <summary>
    /// The first exception raised by any dialog answer; ?? keeps the earliest, so later failures
    /// that follow from it don't hide the cause.
    /// </summary>
    private Exception failure;

    /// <summary>Answers the next dialog of that type; when answer throws, the dialog is cancelled and the test fails.</summary>
    private void Answer<T>(Action<T> answer) where T : Form
    {
      // The callback must not throw out of the dialog's message loop, so the exception is stored
      // and the dialog is cancelled, letting the blocked ShowDialog return instead of hanging the
      // test.
      OpenDialog.Answer<T>(form =>
      {
        try
        {
          answer(form);
        }
        catch (Exception e)
        {
          failure = failure ?? e;
          // Setting DialogResult on a modal form closes it.
          form.DialogResult = DialogResult.Cancel;
        }
      });
    }

    /// <summary>Answers the next dialog that the test's thread opens and that is not the browser itself (a file dialog, a message box).</summary>
    private void AnswerOther(Action<Form> answer)
    {
      // A WinForms Timer ticks on the thread that created it, so polling every 50 ms keeps running
      // inside the nested message loop of whatever modal dialog is open.
      var timer = new Timer { Interval = 50 };
      timer.Tick += (s, e) =>
      {
        // !InvokeRequired keeps only forms created on this thread, and the browser is excluded, so
        // the first other visible form is taken, for example a file dialog or a message box.
        Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && !f.InvokeRequired && !(f is FormBidData));
        if (form == null)
          return;
        // The timer stops and is disposed before answering, so it answers exactly one form.
        timer.Stop();
        timer.Dispose();
        try
        {
          answer(form);
        }
        catch (Exception exception)
        {
          failure = failure ?? exception;
          form.DialogResult = DialogResult.Cancel;
        }
      };
      timer.Start();
    }

    /// <summary>Runs the modal command; look sees the shown form, then OK (or Cancel) closes it (Cancel when look throws).</summary>
    private Result RunModal(UIApplication application, Action<UcBidData> look, bool ok = true)
    {
      // The answer is registered before Run because Run blocks until the browser closes.
      Answer<FormBidData>(form =>
      {
        // look runs while the browser is shown; OK or Cancel is clicked only after it returns, and
        // a throw from look leads to Cancel through Answer.
        look(form.bidData);
        (ok ? form.bidData.ButtonOK : form.bidData.ButtonCancel).PerformClick();
      });
      Result result = Run(new BidDataCommand(), application);
      // Rethrown as XunitException with the full text, including the stack trace of the original
      // failure.
      if (failure != null)
        throw new Xunit.Sdk.XunitException(failure.ToString());
      return result;
    }

    private static string[] Children(TreeNode node)
    {
      // Only the immediate children are read, not the whole subtree.
      return node.Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray();
    }

    private static string[] Column(UcBidData bidData, string name)
    {
      // Convert.ToString turns a null or DBNull cell into an empty string; a column name missing
      // from the grid throws.
      return bidData.dataGridView.Rows.Cast<DataGridViewRow>().Select(r => Convert.ToString(r.Cells[name].Value)).ToArray();
    }

    [Fact]
    public void TheModalBrowserGroupsTheSelectedElementsByLevelWithTheirMarks()
    {
      // The selection covers all eight elements, which sit on two levels.
      UIApplication application = TestModel.Open("browser.xml", All);
      string[] levels = null, marks = null, shown = null;

      Result result = RunModal(application, bidData =>
      {
        levels = Children(bidData.treeView.Nodes[0]);
        marks = Column(bidData, "Mark");
        shown = bidData.dataGridView.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).Select(c => c.Name).ToArray();
      });

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "Level 1", "Level 2" }, levels);
      // Ordinal order compares character by character, so "1" < "11" < "12" < "13" < "2", and
      // digits sort before "W"; sorting makes the check independent of row order.
      Assert.Equal(new[] { "1", "11", "12", "13", "2", "W-01", "W-02", "W-03" }, marks.OrderBy(m => m, StringComparer.Ordinal));
      Assert.Contains("Mark", shown);
      // The hidden-element field must stay out of the visible columns.
      Assert.DoesNotContain(ZenneNia.Extentions.Common.Controls.GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid, shown);
    }
    private static void Click(UcBidData bidData, string menuItem)
    {
      // The lookup is keyed by menu item name and throws when the name is missing; PerformClick
      // runs the handler synchronously.
      bidData.CommandsController._contextMenuItems[menuItem].PerformClick();
    }

    private static void SelectRows(UcBidData bidData, string column, params string[] values)
    {
      // Collects the cells of one column whose text equals any of the given values.
      List<DataGridViewCell> cells = bidData.dataGridView.Rows.Cast<DataGridViewRow>().Select(r => r.Cells[column])
        .Where(c => values.Contains(Convert.ToString(c.Value))).ToList();
      // Setting CurrentCell selects that cell, so the selection is cleared afterwards and then set
      // cell by cell; cells[0] throws when nothing matches.
      bidData.dataGridView.CurrentCell = cells[0];
      bidData.dataGridView.ClearSelection();
      foreach (DataGridViewCell cell in cells)
        cell.Selected = true;
    }

    private static IEnumerable<Control> Descendants(Control control)
    {
      // Depth-first and pre-order: each control comes before its own descendants.
      return control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Descendants(c)));
    }

    private static Button FindButton(Control control, string name)
    {
      // Find with true searches all nested controls; [0] throws when the name is absent, and the
      // cast throws when the control isn't a Button.
      return (Button)control.Controls.Find(name, true)[0];
    }

    [Fact]
    public void TheModelessBrowserFollowsAChangeMadeInTheModelWhileItIsOpen()
    {
      UIApplication application = TestModel.Open("browser.xml", 701, 702, 703);
      Document document = application.ActiveUIDocument.Document;

      // The modeless command returns at once; raising Idling lets the browser finish showing.
      Result result = Run(new BidDataModelessCommand(), application);
      Session.RaiseIdling(application);
      // A second start while the browser is open brings that one to the front.
      Run(new BidDataModelessCommand(), application);
      Session.RaiseIdling(application);
      FormBidData form = Application.OpenForms.OfType<FormBidData>().Single();
      // Changes element 702's mark from W-02 to W-22 in its own committed transaction.
      using (Transaction transaction = new Transaction(document, "Mark"))
      {
        transaction.Start();
        document.GetElement(new ElementId(702)).get_Parameter(BuiltInParameter.ALL_MODEL_MARK).Set("W-22");
        transaction.Commit();
      }
      // The grid is read straight after Commit, with no idling in between, so the browser must
      // update on the change itself.
      string[] marks = Column(form.bidData, "Mark");
      form.bidData.ButtonCancel.PerformClick();
      Session.RaiseIdling(application);

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(new[] { "W-01", "W-03", "W-22" }, marks.OrderBy(m => m));
      // Cancel must dispose the modeless form and remove every Idling handler it added.
      Assert.True(form.IsDisposed);
      Assert.False(Session.HasIdlingHandlers(application));
    }

    /// <summary>Ticks (or unticks) the field in the grouping dialog and clicks OK.</summary>
    private void GroupBy(UcBidData bidData, string field, bool on)
    {
      // The item is matched by its Tag, which holds the field name; Single throws if no item or
      // more than one matches.
      Answer<FormConfgirueGrouping>(grouping =>
      {
        ListView fields = (ListView)grouping.Controls.Find("listViewFields", true)[0];
        fields.Items.Cast<ListViewItem>().Single(x => (string)x.Tag == field).Checked = on;
        FindButton(grouping, "buttonOK").PerformClick();
      });
      FindButton(bidData, "buttonConfigureGrouping").PerformClick();
    }

    [Fact]
    public void AFieldAddedInTheGroupingDialogRegroupsTheTree()
    {
      UIApplication application = TestModel.Open("browser.xml", All);
      string[] underLevel1 = null;

      RunModal(application, bidData =>
      {
        GroupBy(bidData, "Category", true);
        // Nodes[0] is the root and its first child is Level 1, so these are the groups one step
        // below the level.
        underLevel1 = Children(bidData.treeView.Nodes[0].Nodes[0]);
      });

      Assert.Equal(new[] { "Doors", "Walls", "Windows" }, underLevel1.OrderBy(n => n));
    }

    [Fact]
    public void AConfigurationIsSavedRenamedAndDeletedAsItsFiles()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 912, 913);
      // Saved configurations are kept per category, here under the Windows folder for the three
      // selected elements.
      string categoryFolder = Path.Combine(ApplicationData.Folder, TelveTor.Global.GlobalConstants.Folder_MultiConfigurations, "Windows");
      string[] afterSave = null, afterRename = null, afterDelete = null, afterRenameToAnother = null;

      RunModal(application, bidData =>
      {
        var configurations = bidData.FormMultiConfigurationController;
        Answer<FormGetValue>(name => { name.SetDefaultValueString("North"); ((Button)name.AcceptButton).PerformClick(); });
        // Each save writes two files, named with the sg_ and sp_ prefixes followed by the
        // configuration name.
        configurations.SaveFileAs();
        afterSave = Directory.GetFiles(categoryFolder).Select(Path.GetFileName).OrderBy(n => n).ToArray();
        Answer<FormGetValue>(name => { name.SetDefaultValueString("South"); ((Button)name.AcceptButton).PerformClick(); });
        configurations.RenameClick();
        afterRename = Directory.GetFiles(categoryFolder).Select(Path.GetFileName).OrderBy(n => n).ToArray();
        // No dialog is answered here, so deletion goes ahead without a confirmation prompt,
        // removing both files of the current configuration.
        configurations.DeleteClick();
        afterDelete = Directory.GetFiles(categoryFolder).Select(Path.GetFileName).ToArray();
        foreach (string saved in new[] { "North", "South" })
        {
          Answer<FormGetValue>(name => { name.SetDefaultValueString(saved); ((Button)name.AcceptButton).PerformClick(); });
          configurations.SaveFileAs();
        }
        // Renaming South to North is refused with a message, and both keep their files.
        Answer<FormGetValue>(name => { name.SetDefaultValueString("North"); ((Button)name.AcceptButton).PerformClick(); AnswerOther(message => message.Close()); });
        configurations.RenameClick();
        afterRenameToAnother = Directory.GetFiles(categoryFolder).Select(Path.GetFileName).OrderBy(n => n).ToArray();
      });

      Assert.Equal(new[] { "sg_North.xml", "sp_North.xml" }, afterSave);
      Assert.Equal(new[] { "sg_South.xml", "sp_South.xml" }, afterRename);
      Assert.Empty(afterDelete);
      // Both pairs of files survive the refused rename.
      Assert.Equal(new[] { "sg_North.xml", "sg_South.xml", "sp_North.xml", "sp_South.xml" }, afterRenameToAnother);
    }

    [Fact]
    public void AConfigurationOpenedInTheModelessBrowserBringsBackItsSavedFilter()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 912, 913);
      Run(new BidDataModelessCommand(), application);
      Session.RaiseIdling(application);
      FormBidData form = Application.OpenForms.OfType<FormBidData>().Single();
      UcBidData bidData = form.bidData;
      try
      {
        SelectRows(bidData, "Mark", "11", "12");
        // The filter is applied before saving so that the saved configuration carries it.
        Click(bidData, "menuItemFilterBySelectedData");
        Answer<FormGetValue>(name => { name.SetDefaultValueString("Two"); ((Button)name.AcceptButton).PerformClick(); });
        bidData.FormMultiConfigurationController.SaveFileAs();
        Click(bidData, "menuItemRemoveFilter");
        string[] unfiltered = Column(bidData, "Mark");
        // The first combo box under the main panel is taken as the configuration selector.
        ComboBox configurations = Descendants(bidData.tableLayoutPanelMainControl).OfType<ComboBox>().First();
        int two = Enumerable.Range(0, configurations.Items.Count).Single(i => configurations.GetItemText(configurations.Items[i]) == "Two");
        // Selecting a different index first makes the change to two raise SelectedIndexChanged;
        // setting the current index again raises nothing. For example, if two is 0, the index goes
        // to 1 and then back to 0.
        configurations.SelectedIndex = two == 0 ? 1 : 0;
        // The modeless browser needs idling between steps; the modal version below shows the
        // result without it.
        Session.RaiseIdling(application);
        configurations.SelectedIndex = two;
        Session.RaiseIdling(application);

        // Three rows confirm that the filter really was removed before the configuration was
        // reopened.
        Assert.Equal(3, unfiltered.Length);
        Assert.Equal(new[] { "11", "12" }, Column(bidData, "Mark").OrderBy(m => m));
        Assert.Null(failure);
      }
      finally
      {
        // The modeless form is closed even when an assertion fails, and idling lets its cleanup
        // run.
        form.Close();
        Session.RaiseIdling(application);
      }
    }

    [Fact]
    public void AConfigurationChosenInTheModalBrowserIsShownAtOnceWithItsGroupingAndFilter()
    {
      UIApplication application = TestModel.Open("browser.xml", All);
      string[] marks = null, underLevel1 = null;

      RunModal(application, bidData =>
      {
        GroupBy(bidData, "Category", true);
        SelectRows(bidData, "Mark", "11", "12");
        Click(bidData, "menuItemFilterBySelectedData");
        Answer<FormGetValue>(name => { name.SetDefaultValueString("Two"); ((Button)name.AcceptButton).PerformClick(); });
        bidData.FormMultiConfigurationController.SaveFileAs();
        // Grouping and filter are undone after saving, so reopening the configuration must restore
        // both.
        GroupBy(bidData, "Category", false);
        Click(bidData, "menuItemRemoveFilter");
        ComboBox configurations = Descendants(bidData.tableLayoutPanelMainControl).OfType<ComboBox>().First();
        int two = Enumerable.Range(0, configurations.Items.Count).Single(i => configurations.GetItemText(configurations.Items[i]) == "Two");
        configurations.SelectedIndex = two == 0 ? 1 : 0;
        configurations.SelectedIndex = two;
        marks = Column(bidData, "Mark");
        underLevel1 = Children(bidData.treeView.Nodes[0].Nodes[0]);
      });

      Assert.Equal(new[] { "11", "12" }, marks.OrderBy(m => m));
      Assert.Equal(new[] { "Doors", "Walls", "Windows" }, underLevel1.OrderBy(n => n));
    }

    [Fact]
    public void RowsAreFilteredBySelectedCellsAndByDistinctValuesAndSortedByTheChosenColumn()
    {
      UIApplication application = TestModel.Open("browser.xml", All);
      string[] bySelected = null, byDistinct = null, sorted = null;

      RunModal(application, bidData =>
      {
        SelectRows(bidData, "Mark", "11", "12");
        Click(bidData, "menuItemFilterBySelectedData");
        bySelected = Column(bidData, "Mark");
        Click(bidData, "menuItemRemoveFilter");
        SelectRows(bidData, "Level", "Level 2");
        // The distinct-values dialog lists the values of the selected column; picking its Level 2
        // cell keeps only rows on Level 2, which in this fixture is a single row, mark W-02.
        Answer<FormShowData>(distinct =>
        {
          distinct.dataGrid.ClearSelection();
          distinct.dataGrid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells["Level"].Value == "Level 2").Cells["Level"].Selected = true;
          distinct.DialogResult = DialogResult.OK;
        });
        Click(bidData, "menuItemDistinctValues");
        byDistinct = Column(bidData, "Mark");
        Click(bidData, "menuItemRemoveFilter");
        Answer<FormSortDgv>(sort =>
        {
          ListView fields = (ListView)sort.Controls.Find("listViewFields", true)[0];
          fields.Items.Cast<ListViewItem>().Single(x => (string)x.Tag == "Mark").Checked = true;
          FindButton(sort, "buttonOK").PerformClick();
        });
        Click(bidData, "menuItemSort");
        sorted = Column(bidData, "Mark");
      });

      Assert.Equal(new[] { "11", "12" }, bySelected.OrderBy(m => m));
      Assert.Equal(new[] { "W-02" }, byDistinct);
      // Here the exact order is asserted, not a sorted copy; it matches the ordinal order of the
      // first test.
      Assert.Equal(new[] { "1", "11", "12", "13", "2", "W-01", "W-02", "W-03" }, sorted);
    }

    [Fact]
    public void SelectedRowsAreSelectedAndIsolatedInTheActiveViewAndUnhiddenAgain()
    {
      UIApplication application = TestModel.Open("browser.xml", All);
      Document document = application.ActiveUIDocument.Document;
      Autodesk.Revit.DB.View view = document.ActiveView;
      int[] selected = null;
      bool[] hiddenWhileIsolated = null, hiddenAfterUnhide = null;
      // Reads whether 901 and 902, the rows to be selected, and 701, which is left unselected, are
      // hidden in the active view.
      Func<bool[]> hidden = () => new[] { 901, 902, 701 }.Select(id => document.GetElement(new ElementId(id)).IsHidden(view)).ToArray();

      RunModal(application, bidData =>
      {
        SelectRows(bidData, "Mark", "1", "2");
        // Puts the elements of the selected rows into the model's UI selection.
        bidData._elementViewControl.SelectElementsInProject();
        selected = application.ActiveUIDocument.Selection.GetElementIds().Select(id => id.IntegerValue).OrderBy(i => i).ToArray();
        Click(bidData, TelveTor.Global.GlobalConstants.menuItemIsolateSelectedElementsInActiveView);
        hiddenWhileIsolated = hidden();
        Click(bidData, TelveTor.Global.GlobalConstants.menuItemUnhideHiddenElements);
        hiddenAfterUnhide = hidden();
      });

      Assert.Equal(new[] { 901, 902 }, selected);
      // Isolating hides every element except the selected ones, so 701 is hidden while 901 and 902
      // stay visible.
      Assert.Equal(new[] { false, false, true }, hiddenWhileIsolated);
      Assert.Equal(new[] { false, false, false }, hiddenAfterUnhide);
    }

    [Fact]
    public void TheGridIsExportedToAnExcelWorkbookWithItsShownRows()
    {
      UIApplication application = TestModel.Open("browser.xml", 911, 912, 913);
      string workbook = Path.Combine(folder, "windows.xlsx");
      // Created so that the path typed into the file dialog points at an existing folder.
      Directory.CreateDirectory(folder);

      RunModal(application, bidData =>
      {
        // The file dialog: its file name box is the one editable combo box.
        AnswerOther(dialog =>
        {
          // The file name box is the only combo box with the DropDown style; Replace drops the &
          // mnemonic marker before comparing the button text.
          Descendants(dialog).OfType<ComboBox>().Single(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = workbook;
          Descendants(dialog).OfType<Button>().Single(b => b.Text.Replace("&", "") == "Save").PerformClick();
        });
        FindButton(bidData, "buttonExport2Excel").PerformClick();
      });

      // Run has returned by now, so the workbook is complete; row 1 holds the headers, and the
      // Mark column is found by its header text.
      using (var book = new ClosedXML.Excel.XLWorkbook(workbook))
      {
        var sheet = book.Worksheets.First();
        int mark = sheet.Row(1).CellsUsed().Single(c => c.GetString() == "Mark").Address.ColumnNumber;
        Assert.Equal(new[] { "11", "12", "13" }, Enumerable.Range(2, 3).Select(r => sheet.Cell(r, mark).GetString()).OrderBy(m => m));
        // Row 5 is empty, so only the three shown rows were written.
        Assert.True(sheet.Cell(5, mark).IsEmpty());
      }
    }

    [Fact]
    public void TheGridIsDrawnAsATableInTheActiveLegendView()
    {
      // legend.xml opens with a legend view active, which the table is drawn into.
      UIApplication application = TestModel.Open("legend.xml", 701, 702, 703, 704);
      Document document = application.ActiveUIDocument.Document;

      RunModal(application, bidData => FindButton(bidData, "buttonDrawTable").PerformClick());

      // The collector is limited to the active view; the table has a "Mark" header cell and one
      // "Level 1" cell for each of the four rows.
      List<string> texts = new FilteredElementCollector(document, document.ActiveView.Id).OfClass(typeof(TextNote)).Cast<TextNote>().Select(t => t.Text).ToList();
      Assert.Contains("Mark", texts);
      Assert.Equal(4, texts.Count(t => t == "Level 1"));
    }

    [Fact]
    public void CancelUndoesWhatTheModalBrowserChanged()
    {
      UIApplication application = TestModel.Open("legend.xml", 701, 702, 703, 704);
      Document document = application.ActiveUIDocument.Document;
      // The count covers the whole document, not just one view, so it can be compared after the
      // browser closes.
      int before = new FilteredElementCollector(document).OfClass(typeof(TextNote)).ToElements().Count;
      int drawn = 0;

      Result result = RunModal(application, bidData =>
      {
        FindButton(bidData, "buttonDrawTable").PerformClick();
        drawn = new FilteredElementCollector(document).OfClass(typeof(TextNote)).ToElements().Count;
      }, false);

      // false makes RunModal click Cancel: the drawn notes must exist while the browser is open
      // and be gone afterwards.
      Assert.Equal(Result.Cancelled, result);
      Assert.True(drawn > before);
      Assert.Equal(before, new FilteredElementCollector(document).OfClass(typeof(TextNote)).ToElements().Count);
    }

    [Fact]
    public void TheShownColumnsAreThoseChosenInTheParametersDialog()
    {
      UIApplication application = TestModel.Open("browser.xml", 901, 902);
      bool hadNote = true, hasNote = false;

      RunModal(application, bidData =>
      {
        // Note is not among the columns shown by default.
        hadNote = bidData.dataGridView.Columns.Contains("Note");
        Answer<FormShowData>(parameters =>
        {
          parameters.dataGrid.ClearSelection();
          // The whole Note row is selected, not a single cell, to choose that parameter.
          parameters.dataGrid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells["Name"].Value == "Note").Selected = true;
          parameters.DialogResult = DialogResult.OK;
        });
        FindButton(bidData, "buttonSelectParameters").PerformClick();
        hasNote = bidData.dataGridView.Columns.Contains("Note");
      });

      Assert.False(hadNote);
      Assert.True(hasNote);
    }

    [Fact]
    public void WithNothingSelectedTheBrowserShowsTheCategoriesChosenInItsCategoryDialog()
    {
      // With no ids the selection is empty, so the category dialog opens before the browser; its
      // answer must be queued before RunModal.
      UIApplication application = TestModel.Open("browser.xml");
      string caption = null;
      int rows = 0;
      Answer<FormShowData>(categories =>
      {
        categories.dataGrid.ClearSelection();
        categories.dataGrid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells["Name"].Value == "Doors").Selected = true;
        categories.DialogResult = DialogResult.OK;
      });

      RunModal(application, bidData =>
      {
        caption = bidData.FindForm().Text;
        rows = bidData.dataGridView.Rows.Count;
      });

      // The caption ends with the chosen category, and the two rows are the fixture's doors.
      Assert.EndsWith("Doors", caption);
      Assert.Equal(2, rows);
    }

    [Fact]
    public void ASelectionOfSeveralCategoriesIsRefusedWhereOneIsAllowed()
    {
      UIApplication application = TestModel.Open("browser.xml", 701, 901);
      // Elements 701 and 901 belong to different categories, while the manager allows only one.
      var manager = new BidDataShowManger(application) { FormDialogType = ZenneNia.Extentions.BIDGUI.Utils.FormDialogType.modal, AllowMultiCategory = false };
      string text = null;
      AnswerOther(box =>
      {
        // The box's message is a text field of the box (it shows no control for it).
        text = string.Join(" ", box.GetType().GetFields(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
          .Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(box)));
        box.DialogResult = DialogResult.OK;
      });

      // false means the selection was refused and no browser was shown.
      bool shown = manager.InitBidDataForm(AddinSettings.LibraryPath);

      Assert.False(shown);
      Assert.Contains(Tallenex.Mui.Localization.GetString("messageBoxMultipleCategoriesSelected"), text);
    }
  }
}
