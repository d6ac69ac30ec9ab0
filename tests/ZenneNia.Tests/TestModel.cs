using System;
using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;

namespace ZenneNia.Tests
{
  /// <summary>Opens the host stand-in's sample models the way the host does.</summary>
  internal static class TestModel
  {
    public static string RepoRoot
    {
      get
      {
        string folder = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(folder, "ZenneNia.sln")))
        {
          folder = Path.GetDirectoryName(folder);
        }
        return folder;
      }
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
}
