/*
 * Runs ConvertToFaceBasedCommand on sample.xml with nothing selected. It checks that the command
 * fails with its message and leaves family 1001 with its OneLevelBasedHosted placement.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  public class ConvertToFaceBasedCommandTests
  {
    [Fact]
    public void FailsWithItsMessageWhenNothingIsSelected()
    {
      UIApplication application = TestModel.Open("sample.xml");
      string message = "";

      Result result = new ConvertToFaceBasedCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());

      Assert.Equal(Result.Failed, result);
      Assert.Equal("Select an instance of the family to convert.", message);
      var family = (Family)application.ActiveUIDocument.Document.GetElement(new ElementId(1001));
      Assert.Equal(FamilyPlacementType.OneLevelBasedHosted, family.FamilyPlacementType);
    }
  }
}
