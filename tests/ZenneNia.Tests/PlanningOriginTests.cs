/*
 * Checks PlanningOriginCommand, which loads a planning-origin marker family into the open project
 * from the folder in AddinSettings.LibraryPath. Each test gets its own empty temp library folder,
 * set in the constructor. Dispose resets the path to null and deletes the folder, so other tests
 * in the ApplicationData collection do not see either.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The planning-origin marker family loaded from the library from its command.</summary>
  [Collection("ApplicationData")]
  public class PlanningOriginTests : IDisposable
  {
    private readonly string folder = Path.Combine(Path.GetTempPath(), "planning-origin-" + Guid.NewGuid().ToString("N"));

    public PlanningOriginTests()
    {
      // Set before any command runs. The folder starts empty, so a test supplies only the family
      // files it needs.
      AddinSettings.LibraryPath = folder;
      Directory.CreateDirectory(folder);
    }

    public void Dispose()
    {
      AddinSettings.LibraryPath = null;
      // Removes the folder together with any files the test copied into it.
      Directory.Delete(folder, true);
    }

    private static Family Family(Document document, string name)
    {
      // Returns null when the family is absent; SingleOrDefault throws if two families share the
      // name.
      return new FilteredElementCollector(document).OfClass(typeof(Family)).Cast<Family>().SingleOrDefault(f => f.Name == name);
    }

    [Fact]
    public void TheMarkerFamilyOfTheProjectsUnitsIsLoadedFromTheLibraryOrTheMissingFileReported()
    {
      // The metric project takes the family of the "M_" file.
      File.Copy(TestModel.Sample("planning-origin-family.xml"), Path.Combine(folder, "M_Planning_Origin.rfa"));
      UIApplication application = TestModel.Open("virtual-grid.xml");
      string message = "";
      Assert.Equal(Result.Succeeded, new PlanningOriginCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
      Family family = Family(application.ActiveUIDocument.Document, "M_Planning_Origin");
      Assert.NotNull(family);
      // The loaded family has exactly one type.
      Assert.Single(family.GetFamilySymbolIds());

      File.Delete(Path.Combine(folder, "M_Planning_Origin.rfa"));
      // After the file is deleted, the model is opened again. The run must then leave one message
      // text, answered OK, and load no family.
      application = TestModel.Open("virtual-grid.xml");
      var texts = IfcInsertElementsTests.AnswerMessageBoxes(DialogResult.OK);
      new PlanningOriginCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());
      Assert.Single(texts);
      Assert.Null(Family(application.ActiveUIDocument.Document, "M_Planning_Origin"));
    }

    [Fact]
    public void TheLibraryBesideTheAddinHoldsTheMarkerFamilyOfBothUnitSystems()
    {
      // The library the add-in ships, as the host loads it.
      AddinSettings.LibraryPath = Path.Combine(TestModel.HostBin, "Addins", "Library");
      // The metric project takes the M_ family and insert-rules.xml takes the I_ family. Dispose
      // still clears the path and deletes the unused temp folder.
      foreach (var (model, name) in new[] { ("virtual-grid.xml", "M_Planning_Origin"), ("insert-rules.xml", "I_Planning_Origin") })
      {
        UIApplication application = TestModel.Open(model);
        string message = "";
        Assert.Equal(Result.Succeeded, new PlanningOriginCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
        Assert.NotNull(Family(application.ActiveUIDocument.Document, name));
      }
    }
  }
}
