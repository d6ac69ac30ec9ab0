/*
 * Checks which insert rules RulesConfiguration offers for the windows category of house.xml, read
 * from a _RulesConfiguration1.xml written into the test's settings folder. Rules match on the
 * related category and on the family's hosting, and they keep the order of the file.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Xunit;
using ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration;
using ZenneNia.Extentions.InsertElements.InsertElements;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>The insert rules a family type is offered in the family-symbol browser.</summary>
  [Collection("ApplicationData")]
  public class RulesConfigurationTests : TempSettingsFolder
  {
    /// <summary>
    /// Builds one item as the file holds it: a fresh GUID, the given name, category, hosting type
    /// and rule, and a layout value of 3.
    /// </summary>
    private static string Item(string name, string category, string hostType, string rule)
    {
      return "<RulesConfigurationItem><RuleUID>" + Guid.NewGuid() + "</RuleUID><RuleName>" + name + "</RuleName>"
        + "<RelatedCategory>" + category + "</RelatedCategory><InsertFamilyType>" + hostType + "</InsertFamilyType>"
        + "<Rule>" + rule + "</Rule><LayoutRuleValue>3</LayoutRuleValue></RulesConfigurationItem>";
    }

    [Fact]
    public void RulesAreThoseOfTheRelatedCategoryAndTheFamilysHostingInFileOrder()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      Category windows = document.Settings.Categories[BuiltInCategory.OST_Windows];
      // Before any file is written, no rule is offered.
      Assert.Empty(RulesConfiguration.Deserialize().GetRules(windows, FamilyHostingBehavior.None));

      // The file holds two point-based window rules, one wall-based window rule and one
      // point-based door rule.
      File.WriteAllText(ApplicationData.GetFileName("_RulesConfiguration1.xml"), "<RulesConfiguration><Items>"
        + Item("Radiator under window", "OST_Windows", "PointBased", "En_UnderWindowsPower")
        + Item("Sill", "OST_Windows", "WallBased", "ElementsInWall")
        + Item("Radiator by door", "OST_Doors", "PointBased", "En_UnderWindowsPower1")
        + Item("Second radiator", "OST_Windows", "PointBased", "ElementsUnderWindowPower")
        + "</Items></RulesConfiguration>");

      RulesConfiguration configuration = RulesConfiguration.Deserialize();
      var rules = configuration.GetRules(windows, FamilyHostingBehavior.None);
      // Only the PointBased window items match FamilyHostingBehavior.None, in file order; the door
      // item is left out.
      Assert.Equal(new[] { "Radiator under window", "Second radiator" }, rules.Select(x => x.RuleName));
      // Both rules read as ElementsUnderWindowPower, including the one stored as
      // En_UnderWindowsPower.
      Assert.All(rules, x => Assert.Equal(ElementInserRulesType.ElementsUnderWindowPower, x.Rule));
      // The layout value text "3" is read as the number 3.
      Assert.Equal(3, rules[0].LayoutRuleValue);
      // Wall hosting matches only the WallBased item. Face matches none, and a null category gives
      // an empty list instead of an exception.
      Assert.Equal("Sill", configuration.GetRules(windows, FamilyHostingBehavior.Wall).Single().RuleName);
      Assert.Empty(configuration.GetRules(windows, FamilyHostingBehavior.Face));
      Assert.Empty(configuration.GetRules(null, FamilyHostingBehavior.None));
    }
  }
}
