using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;

namespace ZenneNia.Tests
{
  /// <summary>Opens the host stand-in's sample models the way the host does.</summary>
  internal static class TestModel
  {
    public static string RepoRoot => Metadata("RepoRoot");

    /// <summary>The host stand-in's folder, with the add-ins in its Addins folder.</summary>
    public static string HostBin => Metadata("HostBin");

    private static string Metadata(string key)
    {
      return typeof(TestModel).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().Single(a => a.Key == key).Value;
    }

    public static string Sample(string name)
    {
      return Path.Combine(RepoRoot, "stubs", "RevitHost", "samples", name);
    }

    public static UIApplication Open(string sample, params int[] selected)
    {
      UIApplication application = Session.CreateApplication();
      UIDocument document = application.OpenAndActivateDocument(Sample(sample));
      document.Selection.SetElementIds(Array.ConvertAll(selected, id => new ElementId(id)));
      return application;
    }
  }

  /// <summary>A test class whose settings go to a folder of its own, removed after each test.</summary>
  public abstract class TempSettingsFolder : IDisposable
  {
    protected readonly string folder = Path.Combine(Path.GetTempPath(), "tests-" + Guid.NewGuid().ToString("N"));
    private readonly string savedFolder = ZenneNia.Extentions.Utilities.ApplicationData.Folder;

    protected TempSettingsFolder()
    {
      ZenneNia.Extentions.Utilities.ApplicationData.Folder = folder;
    }

    public void Dispose()
    {
      ZenneNia.Extentions.Utilities.ApplicationData.Folder = savedFolder;
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }
  }
}
