/*
 * Checks the opening commands against the pipe-through-wall and duct-through-wall samples:
 * importing from an openings file, cutting from an HTML clash report, and updating after the
 * opening or its pipe changes. Each test opens its sample through TestModel before it runs a
 * command. Where a command shows a modal form, OpenDialog.Answer is armed first, because the
 * command blocks until that form closes and the timer's tick only runs in the message loop the
 * modal form pumps. Results are read back from the model's generic-model instances and from the
 * pair records kept in extensible storage.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Xunit;
using ZenneNia.Extentions.Common.Openings;
using ZenneNia.Extentions.CutOpening.PersistenceData;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>Openings for the pipe crossing the wall of pipe-through-wall.xml (records in extensible storage, as the storage sample's tests).</summary>
  [Collection("StorageSample")]
  public class OpeningsTests
  {
    /// <summary>
    /// The point where the sample's pipe crosses wall 2001, and so where an opening's location
    /// point must sit. The update test moves the opening away from this point and back to it.
    /// </summary>
    private static readonly XYZ Crossing = new XYZ(10, 0, 5);

    /// <summary>
    /// Runs the import on pipe-openings.xml and asserts that it succeeded. It then returns the one
    /// opening found, or null if there is none; SingleOrDefault throws if the import left more than
    /// one.
    /// </summary>
    private static FamilyInstance Import(UIApplication application)
    {
      string message = "";
      Assert.Equal(Result.Succeeded, ImportOpeningsCommand.Import(application, TestModel.Sample("pipe-openings.xml"), ref message));
      return Openings(application.ActiveUIDocument.Document).SingleOrDefault();
    }

    /// <summary>The openings cut by the commands (7001 was in the model before).</summary>
    private static List<FamilyInstance> Openings(Document document)
    {
      // Instance 7001 is a generic model already in the sample, so it is left out. Without this
      // filter every count would be one too high and Assert.Empty would fail.
      return new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_GenericModel).OfClass(typeof(FamilyInstance))
        .Cast<FamilyInstance>().Where(i => i.Id.IntegerValue != 7001).ToList();
    }

    /// <summary>
    /// Runs the change in its own committed transaction, because the Revit API refuses model edits
    /// made outside one.
    /// </summary>
    private static void Change(Document document, System.Action change)
    {
      using (Transaction transaction = new Transaction(document, "change"))
      {
        transaction.Start();
        change();
        transaction.Commit();
      }
    }

    [Fact]
    public void AnImportedOpeningIsCutWhereThePipeCrossesTheWallAndRecordedOnce()
    {
      UIApplication application = TestModel.Open("pipe-through-wall.xml");
      Document document = application.ActiveUIDocument.Document;

      FamilyInstance opening = Import(application);

      // The opening is hosted by wall 2001 and sits on the crossing point.
      Assert.Equal(2001, opening.Host.Id.IntegerValue);
      Assert.True(((LocationPoint)opening.Location).Point.IsAlmostEqualTo(Crossing));
      // A round opening as wide as the pipe's outside diameter, as deep as the wall.
      Assert.Equal(0.36089238845144356, opening.get_Parameter("D").AsDouble(), 9);
      Assert.Equal(0.65616797900262469, opening.get_Parameter("Depth").AsDouble(), 9);
      // Exactly one pair record is stored. It names the new opening by its id and carries change
      // state None right after the import.
      ElementPair record = ElementPairCollection.ReadElementPairCollectionForDocument(document).Single();
      Assert.Equal(opening.Id.IntegerValue, record.Id);
      Assert.Equal(ElementChangeType.None, record.PairStateType);
      // The same file again finds the crossing cut already.
      Import(application);
      // The second import adds neither an instance nor a second record; the opening it returns is
      // ignored.
      Assert.Single(Openings(document));
      Assert.Single(ElementPairCollection.ReadElementPairCollectionForDocument(document));
    }

    [Fact]
    public void CutOpeningsCutsTheReportsCrossingWithThePipesSize()
    {
      UIApplication application = TestModel.Open("pipe-through-wall.xml");
      string asked = null;
      // Armed before Cut, which blocks while its form is shown. The first visible form of any type
      // is answered OK, and its title is kept so it can be checked below against the component
      // name.
      OpenDialog.Answer<System.Windows.Forms.Form>(form => { asked = form.Text; form.DialogResult = System.Windows.Forms.DialogResult.OK; });

      // Cut reads the crossing from the HTML clash report and returns only after the answered form
      // has closed.
      Assert.Equal(Result.Succeeded, CutOpeningsCommand.Cut(application, TestModel.Sample("pipe-through-wall.html")));

      FamilyInstance opening = Openings(application.ActiveUIDocument.Document).Single();
      Assert.Equal(2001, opening.Host.Id.IntegerValue);
      Assert.True(((LocationPoint)opening.Location).Point.IsAlmostEqualTo(Crossing));
      // The size comes from the pipe, as in the import test, and is compared in feet to 9 decimal
      // places.
      Assert.Equal(0.36089238845144356, opening.get_Parameter("D").AsDouble(), 9);
      Assert.Equal(ZenneNia.Extentions.Common.ConfigAppDomain.GetComponentName(), asked);
    }

    [Fact]
    public void CutOpeningsCutsADuctsCrossingWithTheDuctsWidthAndHeight()
    {
      // duct-through-wall.xml: the duct is 1 ft wide and 0.5 ft high (RBS_CURVE_WIDTH_PARAM, RBS_CURVE_HEIGHT_PARAM).
      UIApplication application = TestModel.Open("duct-through-wall.xml");
      // Same dialog handling as the pipe test, but the title is not checked here.
      OpenDialog.Answer<System.Windows.Forms.Form>(form => form.DialogResult = System.Windows.Forms.DialogResult.OK);

      Assert.Equal(Result.Succeeded, CutOpeningsCommand.Cut(application, TestModel.Sample("duct-through-wall.html")));

      FamilyInstance opening = Openings(application.ActiveUIDocument.Document).Single();
      Assert.Equal(2001, opening.Host.Id.IntegerValue);
      // A duct gives a rectangular opening: b takes the duct's width and h its height, both in
      // feet.
      Assert.Equal(1, opening.get_Parameter("b").AsDouble(), 9);
      Assert.Equal(0.5, opening.get_Parameter("h").AsDouble(), 9);
    }

    [Fact]
    public void AReportNamingElementsNotInTheModelIsRefusedWithItsMessage()
    {
      UIApplication application = TestModel.Open("pipe-through-wall.xml");
      string report = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "report-" + System.Guid.NewGuid().ToString("N") + ".html");
      // A copy of the pipe report in a temp file, with the ids 5001 and 2001 rewritten to 5999 and
      // 2999, which the model does not hold.
      System.IO.File.WriteAllText(report, System.IO.File.ReadAllText(TestModel.Sample("pipe-through-wall.html")).Replace("ID 5001", "ID 5999").Replace("ID 2001", "ID 2999"));
      string shown = null;
      // Here the form is closed without a result, and its title is kept to show that the component
      // reported the refusal.
      OpenDialog.Answer<System.Windows.Forms.Form>(form => { shown = form.Text; form.Close(); });
      try
      {
        // The command fails instead of cutting. The temp report is removed even if this assertion
        // throws.
        Assert.Equal(Result.Failed, CutOpeningsCommand.Cut(application, report));
      }
      finally
      {
        System.IO.File.Delete(report);
      }

      Assert.Equal(ZenneNia.Extentions.Common.ConfigAppDomain.GetComponentName(), shown);
      // Nothing was cut.
      Assert.Empty(Openings(application.ActiveUIDocument.Document));
    }

    [Fact]
    public void UpdateTakesAMovedOpeningIntoItsRecordOrPutsItBack()
    {
      UIApplication application = TestModel.Open("pipe-through-wall.xml");
      Document document = application.ActiveUIDocument.Document;
      FamilyInstance opening = Import(application);
      XYZ moved = new XYZ(12, 0, 5);

      // The opening is moved in the model, then updated with false, which writes the new point
      // into its record.
      Change(document, () => ((LocationPoint)opening.Location).Point = moved);
      Assert.Equal(Result.Succeeded, UpdateOpeningsCommand.Update(application, false));
      Assert.True(ElementPairCollection.ReadElementPairCollectionForDocument(document).Single().InsertedPoint.GetXYZ().IsAlmostEqualTo(moved));

      // Moving it back to the crossing and updating with true restores the recorded point, so the
      // opening returns to (12, 0, 5).
      Change(document, () => ((LocationPoint)opening.Location).Point = Crossing);
      Assert.Equal(Result.Succeeded, UpdateOpeningsCommand.Update(application, true));
      Assert.True(((LocationPoint)opening.Location).Point.IsAlmostEqualTo(moved));
    }

    [Fact]
    public void TheOpeningOfADeletedPipeIsDeletedWithItsRecord()
    {
      UIApplication application = TestModel.Open("pipe-through-wall.xml");
      Document document = application.ActiveUIDocument.Document;
      Import(application);

      // Deleting pipe 5001 leaves its opening without a pipe. The update's result is not checked,
      // only its effect.
      Change(document, () => document.Delete(new ElementId(5001)));
      UpdateOpeningsCommand.Update(application, false);

      // Both the instance and its pair record are gone.
      Assert.Empty(Openings(document));
      Assert.Empty(ElementPairCollection.ReadElementPairCollectionForDocument(document));
    }
  }
}
