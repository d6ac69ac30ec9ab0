using System.Linq;
using Autodesk.Revit.DB;
using Xunit;
using ZenneNia.Extentions.Calculate.Profile;

namespace ZenneNia.Tests
{
  /// <summary>The core layers of a floor on areas.xml, whose type has two finish layers above a 200 mm core.</summary>
  public class CoreLayersTests
  {
    /// <summary>Floor 1101 covers the origin, 1102 stands away from it.</summary>
    [Theory]
    [InlineData(1101)]
    [InlineData(1102)]
    public void AFloorsCoreLayerRunsAlongTheMiddleOfTheCoreWhereverTheFloorStands(int id)
    {
      Document document = TestModel.Open("areas.xml").ActiveUIDocument.Document;

      var core = HostObjectProfileUtilities.GetCoreLayers((Floor)document.GetElement(new ElementId(id))).Single();

      Assert.Equal(0.65616797900262469, core.Layer.Width, 9);
      Assert.Equal(8.989501312335959 + 0.65616797900262469 / 2, core.CenterCurve.GetEndPoint(0).Z, 9);
    }
  }
}
