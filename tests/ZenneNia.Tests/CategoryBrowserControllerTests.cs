/*
 * Replaces window 70 of elements.xml with window type 63 through CategoryBrowserController, with
 * and without keeping the old dimensions, and reads back the type the window ends up with.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using Xunit;

namespace ZenneNia.Tests
{
  /// <summary>Replacing windows by the type chosen in the category browser, on elements.xml.</summary>
  public class CategoryBrowserControllerTests
  {
    /// <summary>
    /// Initialize runs first with the windows category and the single element 70. The
    /// keep-old-dimensions option is set before the replace call, so the replace sees it.
    /// </summary>
    private static FamilySymbol ReplaceWindow(bool keepOldDimensions)
    {
      UIApplication application = TestModel.Open("elements.xml");
      var controller = new CategoryBrowserController();
      controller.Initialize(application, new ElementId(BuiltInCategory.OST_Windows), new List<int> { 70 }, null);
      controller.cbKeepOldDimensionsCheckedChanged(keepOldDimensions);

      controller.replaceWithWindowCall(new ElementId(63));

      return ((FamilyInstance)application.ActiveUIDocument.Document.GetElement(new ElementId(70))).Symbol;
    }

    [Fact]
    public void KeepingOldDimensionsMakesATypeOfTheChosenFamilyWithThem()
    {
      FamilySymbol type = ReplaceWindow(true);

      Assert.Equal("Casement", type.Family.Name);
      Assert.Equal("0900 x 1200mm 600x900", type.Name);
      // The widths are in feet: 1.9685 ft is 600 mm and 2.9528 ft is 900 mm. The new Casement type
      // therefore carries the old window's 600 x 900 size, and its name joins the chosen type's
      // name to that size.
      Assert.Equal(1.9685039370078741, type.get_Parameter(BuiltInParameter.GENERIC_WIDTH).AsDouble(), 9);
      Assert.Equal(2.9527559055118111, type.get_Parameter(BuiltInParameter.GENERIC_HEIGHT).AsDouble(), 9);
    }

    [Fact]
    public void OtherwiseTheChosenTypeIsGivenAsItIs()
    {
      // Without the option no type is made, and window 70 simply takes type 63.
      Assert.Equal(63, ReplaceWindow(false).Id.IntegerValue);
    }
  }
}
