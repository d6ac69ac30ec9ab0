/*
 * Checks that RevitExtensionsDynamicUpdateCommand writes an extensible-storage entity on the
 * Project Information of storage.xml. That entity turns dynamic updates off, both through the
 * master flag and for each of four reinforcement kinds.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.REX;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The reinforcement extensions' dynamic updates switched off on Project Information.</summary>
  [Collection("Dialogs")]
  public class RevitExtensionsDynamicUpdateTests
  {
    [Fact]
    public void UpdatesAreSwitchedOffForAllAndForEachReinforcementKind()
    {
      UIApplication application = TestModel.Open("storage.xml");
      string message = "";

      Result result = new RevitExtensionsDynamicUpdateCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());

      Assert.Equal(Result.Succeeded, result);
      // The entity is read back with the schema that RevitExtensionsDynamicUpdate returns.
      Entity entity = application.ActiveUIDocument.Document.ProjectInformation.GetEntity(RevitExtensionsDynamicUpdate.GetRevitExtensionsDynamicUpdateSchema());
      Assert.False(entity.Get<bool>(RevitExtensionsDynamicUpdate.FieldEnableDynamicUpdate));
      IDictionary<string, bool> kinds = entity.Get<IDictionary<string, bool>>(RevitExtensionsDynamicUpdate.FieldEnableDynamicUpdateExtensions);
      // Exactly these four keys must be present, each set to false; a missing kind or one left
      // true fails the comparison.
      Assert.Equal(new Dictionary<string, bool> { { "DReinfBeam", false }, { "DReinfColumn", false }, { "DReinfFootingSpread", false }, { "DReinfWall", false } }, kinds);
    }
  }
}
