/*
 * Maps pipe type 500 to opening type 601 through the combo-box column of the mapping dialog. It
 * then checks that the mapping is stored on project information and shown again with a readable
 * caption on the next run. Both runs share one model: the first edits the grid and accepts, the
 * second only reads the row and cancels.
 */
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.MappingUtilities.Forms;
using ZenneNia.Extentions.MappingUtilities.Persistance;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The pipe type 500 of pipe-through-wall.xml mapped to the opening type 601.</summary>
  [Collection("Dialogs")]
  public class TypeMappingTests
  {
    private static DataGridViewRow PipeTypeRow(MODIFY2_Mapping form)
    {
      // Rows are matched by the element id in the hidden info column; Single fails unless type 500
      // is listed exactly once.
      return form.elementBrowser.bidBrowser.dataGridView.Rows.Cast<DataGridViewRow>()
        .Single(r => ((TelveTor.ElementExtentions.ElementInfoCS)r.Cells["ZALTEZAElementHid"].Value).Id == 500);
    }

    private static Result Run(UIApplication application)
    {
      string message = "";
      return new TypeMappingCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    [Fact]
    public void AMappingChosenInTheGridIsSavedOnProjectInformationAndShownAgain()
    {
      UIApplication application = TestModel.Open("pipe-through-wall.xml");
      OpenDialog.Answer<MODIFY2_Mapping>(form =>
      {
        try
        {
          DataGridViewComboBoxCell cell = (DataGridViewComboBoxCell)PipeTypeRow(form).Cells[TypeMappingCommand.OpeningTypeColumn];
          // The value is taken from the cell's own data source, so it is one of the items the
          // combo box offers.
          cell.Value = ((System.Collections.Generic.List<MappingElementInfo>)cell.DataSource).Single(m => m.Id == 601);
          // EndEdit commits the cell's value before OK is clicked.
          form.elementBrowser.bidBrowser.dataGridView.EndEdit();
          form.buttonOK.PerformClick();
        }
        finally
        {
          // Close in finally ends the dialog even when a step above throws.
          form.Close();
        }
      });
      Assert.Equal(Result.Succeeded, Run(application));

      // Read back from the document, not the dialog, so this checks what was stored on project
      // information.
      MappingInfo mapping = MappingProjectInfoPersistance.InitIfExists(application.ActiveUIDocument.Document, "CutOpeningMappingDataSchema",
        "CutOpeningMappingDataField", "Schema for CutOpening element types mapping", new System.Guid("A490E546-E9B4-4E22-98D1-7A069B7724C8")).GetMappingInfo();
      MappingElementInfo pipeType = mapping.MappingElementsInfo.Single();
      Assert.Equal(500, pipeType.Id);
      Assert.Equal(601, pipeType.mappedTo.Single().Id);

      object shown = null;
      object text = null;
      OpenDialog.Answer<MODIFY2_Mapping>(form =>
      {
        // Value and FormattedValue are captured inside the handler, while the form is still open,
        // and asserted after it returns.
        shown = PipeTypeRow(form).Cells[TypeMappingCommand.OpeningTypeColumn].Value;
        text = PipeTypeRow(form).Cells[TypeMappingCommand.OpeningTypeColumn].FormattedValue;
        form.buttonCancel.PerformClick();
      });
      Assert.Equal(Result.Cancelled, Run(application));
      Assert.Equal(601, ((MappingElementInfo)shown).Id);
      Assert.Equal("Opening Round : Opening Round", text); // the family and type, not the class name
    }
  }
}
