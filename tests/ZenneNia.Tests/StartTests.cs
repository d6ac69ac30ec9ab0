/*
 * Starts the add-in two ways. The first is a separate host process that loads it from its
 * manifest, runs one command on a sample and saves, checked through console output and the saved
 * XML. The second is in process, calling startup and shutdown, checked through the ribbon buttons
 * that are registered.
 */
using System.Diagnostics;
using System.IO;
using System.Xml.Linq;
using System.Linq;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The host starts the add-in from its manifest and runs a ribbon command on a model.</summary>
  public class StartTests
  {
    private static (int exitCode, string output) RunHost(string arguments)
    {
      string host = Path.Combine(TestModel.HostBin, "RevitHost.exe");
      // Output is read to the end before WaitForExit, so a full output pipe cannot block the child
      // process.
      var start = new ProcessStartInfo("mono", "\"" + host + "\" " + arguments) { UseShellExecute = false, RedirectStandardOutput = true };
      using (Process process = Process.Start(start))
      {
        string output = process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        return (process.ExitCode, output);
      }
    }

    [Fact]
    public void HostConvertsTheSelectedDoorsFamilyToFaceBased()
    {
      string saved = Path.GetTempFileName();
      var (exitCode, output) = RunHost("\"" + TestModel.Sample("sample.xml") + "\" --command ConvertToFaceBasedCommand --select 3001 --save \"" + saved + "\"");

      // The host's output is the failure message, so a nonzero exit shows what the host printed.
      Assert.True(exitCode == 0, output);
      Assert.Contains("Started ZenneNia: Succeeded", output);
      // Element 1001 of the saved model must now have a work-plane-based placement type.
      XElement family = XDocument.Load(saved).Root.Elements("Element").Single(e => (string)e.Attribute("Id") == "1001");
      Assert.Equal("WorkPlaneBased", family.Elements("Property").Single(p => (string)p.Attribute("Name") == "FamilyPlacementType").Attribute("Value").Value);
    }

    [Fact]
    public void TheCSharpAndVisualBasicQuantityCommandsHaveRibbonCaptionsOfTheirOwn()
    {
      UIControlledApplication controlled = Session.CreateControlledApplication(Session.CreateApplication());
      ZenneNiaApplication start = new ZenneNiaApplication();
      start.OnStartup(controlled);
      start.OnShutdown(controlled);

      var captions = Session.GetPushButtons(controlled).ToDictionary(b => b.ClassName, b => b.Text);
      // Buttons are keyed by command class name, so the C# and Visual Basic commands must carry
      // different captions.
      Assert.NotEqual(captions[typeof(AnalyseQuantitiesCommand).FullName], captions["ZenneNia.Extentions.VB.Start.AnalyzeQuantitiesCommand"]);
    }
  }
}
