/*
 * Looks up the levels of house.xml by elevation. Normally it takes the highest level at or below
 * the elevation, so -1 finds none. With the fourth argument true, it falls back to the nearest
 * level. With the second argument false, 8 resolves to Level 2 even though Level 1 lies below it.
 */
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using Xunit;

namespace ZenneNia.Tests
{
  public class LevelUtilsTests
  {
    [Fact]
    public void LevelByElevationIsTheHighestAtOrBelowElseNearest()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;

      Assert.Equal("Level 1", LevelUtils.GetLevelByElevation(5, true, document).Name);
      Assert.Equal("Level 2", LevelUtils.GetLevelByElevation(9.8425196850393704, true, document).Name);
      Assert.Null(LevelUtils.GetLevelByElevation(-1, true, document));
      Assert.Equal("Level 1", LevelUtils.GetLevelByElevation(-1, true, document, true).Name);
      Assert.Equal("Level 2", LevelUtils.GetLevelByElevation(8, false, document).Name);
      Assert.Equal("Level 1", LevelUtils.GetLevelName(document.GetElement(new ElementId(902))));
    }
  }
}
