/*
 * Checks CollectorUtils lookups on house.xml: one element found by id, by id text or by UniqueId,
 * and element lists by category, by type class or by family name prefix.
 */
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using Xunit;

namespace ZenneNia.Tests
{
  public class CollectorUtilsTests
  {
    [Fact]
    public void FindsElementsByIdIdTextAndUniqueId()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      Element window = document.GetElement(new ElementId(902));

      Assert.Equal(window.Id, CollectorUtils.GetElement(document, 902).Id);
      Assert.Equal(window.Id, CollectorUtils.GetElement(document, "902").Id);
      Assert.Equal(window.Id, CollectorUtils.GetElement(document, window.UniqueId).Id);
      // An invalid id and a null string both give null rather than an exception.
      Assert.Null(CollectorUtils.GetElement(document, ElementId.InvalidElementId));
      Assert.Null(CollectorUtils.GetElement(document, (string)null));
    }

    [Fact]
    public void CategoryQueriesGiveInstancesAndClassQueriesSubclasses()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;

      Assert.Equal(new[] { 902, 903 }, CollectorUtils.GetElementsOfCategory(document, BuiltInCategory.OST_Windows).Select(e => e.Id.IntegerValue).OrderBy(i => i));
      // The class query returns all FamilySymbols, so the test keeps only the window types, 612
      // and 613.
      Assert.Equal(new[] { 612, 613 }, CollectorUtils.GetElementTypesOfClass(document, typeof(FamilySymbol))
        .Where(e => e.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows).Select(e => e.Id.IntegerValue).OrderBy(i => i));
      // "Fix" is a prefix of the family name "Fixed", and only that family starts with it.
      Assert.Equal(new[] { "Fixed" }, CollectorUtils.GetFamiliesByNameStart(document, "Fix").Select(f => f.Name));
    }
  }
}
