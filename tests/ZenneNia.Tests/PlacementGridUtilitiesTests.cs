/*
 * Checks that PlacementGridUtilities.MoveXYElementsToPoints moves instances in plan onto their
 * grid cell's point while each keeps its own elevation.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils;
using Xunit;

namespace ZenneNia.Tests
{
  public class PlacementGridUtilitiesTests
  {
    [Fact]
    public void ElementsMoveInPlanOntoTheirCellsAndKeepTheirHeight()
    {
      // rooms.xml: the desk 1003 stands at (5, 5, 0), the window 1002 at (0, 10, 2.95).
      Document document = TestModel.Open("rooms.xml").ActiveUIDocument.Document;
      FamilyInstance desk = (FamilyInstance)document.GetElement(new ElementId(1003));
      FamilyInstance window = (FamilyInstance)document.GetElement(new ElementId(1002));
      // Only cell [1, 0] is filled; cell [0, 0] stays null.
      XYZ[,] coords = new XYZ[2, 1];
      coords[1, 0] = new XYZ(8, 6, 3);
      // The desk, given 2 and 1, lands on coords[1, 0], so these numbers count from one. The
      // window's 1 and 1 point at the null cell.
      var elements = new List<InsertedElement> { new InsertedElement(desk, null, 2, 1), new InsertedElement(window, null, 1, 1) };

      using (Transaction transaction = new Transaction(document, "move"))
      {
        transaction.Start();
        PlacementGridUtilities.MoveXYElementsToPoints(elements, coords);
        transaction.Commit();
      }

      // The desk takes the x and y of (8, 6, 3) but keeps its z of 0.
      Assert.True(((LocationPoint)desk.Location).Point.IsAlmostEqualTo(new XYZ(8, 6, 0)));
      // The window, whose cell is null, stays where it was.
      Assert.True(((LocationPoint)window.Location).Point.IsAlmostEqualTo(new XYZ(0, 10, 2.9527559055118111)));
    }
  }
}
