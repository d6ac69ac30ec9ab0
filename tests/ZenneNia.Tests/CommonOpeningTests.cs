/*
 * Checks the CommonOpening helpers on windows. The first test reads a window's size in display
 * units and finds or creates a type of that size. The second works out which walls a window may
 * cut in rooms.xml and whether a matching opening already exists.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.Utilities;
using Xunit;

namespace ZenneNia.Tests
{
  public class CommonOpeningTests
  {
    [Fact]
    public void WindowSizeInDisplayUnitsFindsOrMakesTheMatchingType()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      FamilyInstance window = (FamilyInstance)document.GetElement(new ElementId(902));
      double width = 0, height = 0;

      // The sizes come back in display millimetres, not in the model's feet.
      CommonOpening.GetDimensions(window, ref width, ref height, document);

      Assert.Equal(1200, width, 6);
      Assert.Equal(1500, height, 6);
      Assert.True(CommonOpening.IsDimensionsTypeParam(window.Symbol));
      // 600 x 900 matches the existing type 613, while 700 x 800 has no type yet and gives null.
      Assert.Equal(613, CommonOpening.FindFamilySymbolInFamily(window.Symbol.Family, 600, 900, document).Id.IntegerValue);
      Assert.Null(CommonOpening.FindFamilySymbolInFamily(window.Symbol.Family, 700, 800, document));

      string lastSymbol = null;
      FamilySymbol created = null;
      // CreateNewType changes the document, so it runs inside a started transaction that is
      // committed before the lookup below.
      using (Transaction transaction = new Transaction(document, "type"))
      {
        transaction.Start();
        // lastSymbol receives the new type's name, "700 x 800", and created receives the type
        // itself. The lookup by size then finds that same type.
        CommonOpening.CreateNewType(document, window.Symbol, null, ref lastSymbol, window, 700, 800, ref created);
        transaction.Commit();
      }

      Assert.Equal("700 x 800", lastSymbol);
      Assert.Equal(created.Id.IntegerValue, CommonOpening.FindFamilySymbolInFamily(window.Symbol.Family, 700, 800, document).Id.IntegerValue);
    }

    [Fact]
    public void WallsAWindowCutsAndTheOpeningsAlreadyThere()
    {
      // rooms.xml: the window stands in the west wall 701 and faces west; 701, 703 and the
      // interior wall 705 run north-south, 702 and 704 east-west.
      Document document = TestModel.Open("rooms.xml").ActiveUIDocument.Document;
      FamilyInstance window = (FamilyInstance)document.GetElement(new ElementId(1002));
      List<Wall> walls = new FilteredElementCollector(document).OfClass(typeof(Wall)).Cast<Wall>().ToList();

      Assert.All(walls, wall => Assert.True(CommonOpening.IsWallValid(wall)));
      // For a window in the model the list leaves out its host wall 701 and keeps the other four
      // walls.
      Assert.Equal(new[] { 702, 703, 704, 705 },
        CommonOpening.GetValidWallsForLocalWindow(walls, window).Select(w => w.Id.IntegerValue).OrderBy(id => id));
      // For a window from a link the result is the three north-south walls, host 701 included.
      Assert.Equal(new[] { 701, 703, 705 },
        CommonOpening.GetValidWallsForLinkedWindow(walls, null, window).Select(w => w.Id.IntegerValue).OrderBy(id => id));

      Wall host = (Wall)document.GetElement(new ElementId(701));
      Wall other = (Wall)document.GetElement(new ElementId(705));
      // The window itself counts as the opening in its host 701, but not in the interior wall 705.
      Assert.True(CommonOpening.CheckIfExistsGoodOpening(window, host, new List<Element> { window }));
      Assert.False(CommonOpening.CheckIfExistsGoodOpening(window, other, new List<Element> { window }));
      // This overload takes no wall; given only element 1001, it finds no opening for the window.
      Assert.False(CommonOpening.CheckIfExistsGoodOpening(window, new List<Element> { document.GetElement(new ElementId(1001)) }));
    }
  }
}
