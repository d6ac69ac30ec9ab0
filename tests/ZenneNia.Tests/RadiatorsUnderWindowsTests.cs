/*
 * Checks RadiatorsUnderWindowsCommand on radiators.xml, where records in
 * InsertedRadiatorDataPersistence tie radiators to window 1002. The command runs through
 * Session.CreateCommandData. Its effects are read from element locations, from deleted elements
 * and from the persistence's main table.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using TelveTor.ElementExtentions;
using Xunit;
using ZenneNia.Extentions.Calculate.Heating;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>Radiators recorded under a window are moved back under it, onto the room's finish boundary.</summary>
  public class RadiatorsUnderWindowsTests
  {
    /// <summary>
    /// Adds records for radiator 1101 and, with the extra true, for 1102 under window 1002, inside
    /// a committed transaction. It returns the document for further edits.
    /// </summary>
    private static Document Record(UIApplication application)
    {
      Document document = application.ActiveUIDocument.Document;
      using (Transaction transaction = new Transaction(document, "Insert radiators"))
      {
        transaction.Start();
        InsertedRadiatorDataPersistence records = InsertedRadiatorDataPersistence.Init(document, DocumentInfo.GetLinkedDocumentsInformation(document), true);
        Element window = document.GetElement(new ElementId(1002));
        records.AddInsertedRadiatorData(document.GetElement(new ElementId(1101)), window);
        records.AddInsertedRadiatorData(document.GetElement(new ElementId(1102)), window, true);
        transaction.Commit();
      }
      return document;
    }

    private static Result Run(UIApplication application)
    {
      string message = "";
      // Execute takes a message by ref and an element set; neither is checked.
      return new RadiatorsUnderWindowsCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    private static XYZ Point(Document document, int id)
    {
      return ((LocationPoint)document.GetElement(new ElementId(id)).Location).Point;
    }

    [Fact]
    public void TheSamplesRecordedRadiatorsMoveUnderTheirWindowUnlessSizeLockedOrAreDeletedWithoutIt()
    {
      UIApplication application = TestModel.Open("radiators.xml");
      Document document = application.ActiveUIDocument.Document;

      Assert.Equal(Result.Succeeded, Run(application));

      // With the sample's own records, 1101 ends under window 1002, 1102 is expected at (3, 12,
      // 0.5), and 1103 no longer exists.
      Assert.True(Point(document, 1101).IsAlmostEqualTo(new XYZ(0.328083989501312, 10, 0.5)));
      Assert.True(Point(document, 1102).IsAlmostEqualTo(new XYZ(3, 12, 0.5)));
      Assert.Null(document.GetElement(new ElementId(1103)));
    }

    [Fact]
    public void ARadiatorWhoseWindowIsGoneIsDeletedWithItsRecord()
    {
      UIApplication application = TestModel.Open("radiators.xml");
      Document document = Record(application);
      using (Transaction transaction = new Transaction(document, "Delete window"))
      {
        transaction.Start();
        // Deleting the window leaves both recorded radiators without their window.
        document.Delete(new ElementId(1002));
        transaction.Commit();
      }

      Run(application);

      Assert.Null(document.GetElement(new ElementId(1101)));
      Assert.Null(document.GetElement(new ElementId(1102)));
      // Init with null and false re-reads the stored records. No row is left, not even those the
      // sample held before Record added two.
      Assert.Equal(0, InsertedRadiatorDataPersistence.Init(document, null, false).GetDataTableMain().Rows.Count);
    }
  }
}
