/*
 * Checks that the marker symbol comes from the first listed name whose family is loaded, and that
 * null comes back when no listed family is loaded.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.Geometry;
using Xunit;

namespace ZenneNia.Tests
{
  public class SpecialGridTests
  {
    [Fact]
    public void GridMarkerTypeComesFromTheFirstLoadedFamilyNamed()
    {
      Document document = TestModel.Open("rooms.xml").ActiveUIDocument.Document;

      Assert.Equal("Fixed", SpecialGrid.GetSpecialGridFamilySymbol(document, new List<string> { "M_Planning_Origin", "Fixed" }).Family.Name);
      Assert.Null(SpecialGrid.GetSpecialGridFamilySymbol(document, new List<string> { "M_Planning_Origin", "I_Planning_Origin" }));
    }
  }
}
