/*
 * Runs the schema manager command end to end on the storage sample. The handler is registered
 * before Execute because the command opens its data dialog while it runs. The handler selects one
 * schema row and deletes it through the grid's context menu. The test then checks the result
 * twice: in the live schema lookup, and in the text of the saved model.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The schema list, and deleting the selected schemas with their entities.</summary>
  [Collection("Dialogs")]
  public class SchemaManagerTests
  {
    [Fact]
    public void DeletingTheSelectedSchemaErasesItsEntitiesAndKeepsTheOthers()
    {
      UIApplication application = TestModel.Open("storage.xml");
      Guid notes = new Guid("6e1f0c2a-4b7d-4c61-9a0e-3f5d2b8c7a41");
      Guid dynamicUpdate = new Guid("a374c6a6-0384-41a3-b052-7947262d222f");
      OpenDialog.Answer<FormShowData>(form =>
      {
        form.dataGrid.ClearSelection();
        // Single throws unless exactly one row carries this GUID. ClearSelection first means a row
        // selected by default is not deleted along with it.
        form.dataGrid.Rows.Cast<DataGridViewRow>().Single(r => (Guid)r.Cells["GUID"].Value == notes).Selected = true;
        // Opened over the grid, as a right click there does (Mono's ContextMenuStrip.Show alone
        // leaves SourceControl empty).
        typeof(ContextMenuStrip).GetMethod("SetSourceControl", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form.GridContextMenuStrip, new object[] { form.dataGrid });
        form.GridContextMenuStrip.Show(form.dataGrid, 0, 0);
        form.GridContextMenuStrip.Items["miDeleteSchemas"].PerformClick();
        form.Close();
      });

      string message = "";
      Result result = new SchemaManagerCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());

      Assert.Equal(Result.Succeeded, result);
      Assert.Null(Schema.Lookup(notes));
      Assert.NotNull(Schema.Lookup(dynamicUpdate));
      // Saving and searching the file text checks that the schema's entities went away with it,
      // which Schema.Lookup alone does not show.
      string saved = Path.GetTempFileName();
      application.ActiveUIDocument.Document.SaveAs(saved);
      string text = File.ReadAllText(saved);
      File.Delete(saved);
      Assert.DoesNotContain("WallNotes", text);
      Assert.Contains("DynamicUpdate", text);
    }
  }
}
