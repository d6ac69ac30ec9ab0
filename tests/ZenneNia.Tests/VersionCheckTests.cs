/*
 * Tests the version-check command and the static build comparison against a local update service
 * on a free loopback port. The constructor points the add-in's settings at that port. Serve starts
 * the service with a fixed package-to-build table. Dispose clears the address and stops the
 * server, if one was started. A test that never calls Serve finds nothing listening, which is the
 * unreachable case. The tests change static state, so they sit in the Dialogs collection, which
 * xUnit runs one test at a time.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using UpdateService;
using Xunit;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The version check asks the update service at the address of the add-in's settings.</summary>
  [Collection("Dialogs")]
  public class VersionCheckTests : IDisposable
  {
    private readonly int port;
    private UpdateServer server;

    public VersionCheckTests()
    {
      // Port 0 lets the system choose a free loopback port. The listener is stopped at once so
      // that UpdateServer can bind the same port later.
      var probe = new TcpListener(IPAddress.Loopback, 0);
      probe.Start();
      port = ((IPEndPoint)probe.LocalEndpoint).Port;
      probe.Stop();
      AddinSettings.UpdateServiceAddress = "http://127.0.0.1:" + port + "/SoftwareInformation.asmx";
    }

    /// <summary>The update service, naming this latest build of the add-in's package.</summary>
    private void Serve(string latestBuild)
    {
      // Only the comparison theory asks for the "Old", "Odd" and "Nine" packages by name; the
      // command test reads only the add-in's own entry.
      server = new UpdateServer(port, new Dictionary<string, string> { { "ZenneNia", latestBuild }, { "Old", "0000_20110000" }, { "Odd", "12.5" }, { "Nine", "0905_20130801" } });
    }

    public void Dispose()
    {
      AddinSettings.UpdateServiceAddress = null;
      // The server is null when the test never called Serve, as in the unreachable-service test.
      server?.Dispose();
    }

    /// <summary>The add-in is version 12.5.30801: the service's "1205_20130801" is its own build.</summary>
    [Theory]
    [InlineData("1205_20130801", Result.Cancelled, "No newer version of ZenneNia was found.")]
    [InlineData("1205_20130802", Result.Succeeded, "Update to the newer version")]
    [InlineData("1206_20130801", Result.Succeeded, "Update to the newer version")]
    public void TheCommandSaysWhetherTheServiceNamesANewerBuildThanTheAddins(string latestBuild, Result expected, string answer)
    {
      Serve(latestBuild);
      var shown = new System.IO.StringWriter();
      System.IO.TextWriter console = Console.Out;
      // Answers any form the command opens by closing it, so a newer-build dialog never waits for
      // a user.
      OpenDialog.Answer<Form>(form => form.Close());
      string message = "";
      Result result;
      Console.SetOut(shown);
      try
      {
        result = new VersionCheckCommand().Execute(Session.CreateCommandData(TestModel.Open("sample.xml")), ref message, new ElementSet());
      }
      finally
      {
        // Restoring the console in finally keeps a throwing Execute from leaving later tests
        // writing into this buffer.
        Console.SetOut(console);
      }

      Assert.Equal(expected, result);
      // The reply is a whole console line with the [ZenneNia] prefix. Cancelled goes with "no
      // newer version", Succeeded with the update offer.
      Assert.Contains("[ZenneNia] " + answer + Environment.NewLine, shown.ToString());
    }

    /// <summary>
    /// Against the served "1205_20130801", only a current version lower in minor or build number
    /// needs an update. An equal version, the "Old" and "Nine" entries, the "12.5" value that is
    /// not in build form, and a package the service lacks all give false.
    /// </summary>
    [Theory]
    [InlineData("ZenneNia", 5, 12, 30801, false)]
    [InlineData("ZenneNia", 4, 12, 30801, true)]
    [InlineData("ZenneNia", 5, 12, 30800, true)]
    [InlineData("Old", 5, 12, 30800, false)]
    [InlineData("Nine", 5, 9, 30801, false)]
    [InlineData("Odd", 0, 0, 0, false)]
    [InlineData("Unknown", 0, 0, 0, false)]
    public void AnUpdateIsRequiredForAHigherMinorOrBuildOnly(string package, int minor, int major, int build, bool required)
    {
      Serve("1205_20130801");
      // VersionCheck keeps its own static ServiceAddress, so it is copied from the settings before
      // the comparison runs.
      ZenneNia.Extentions.VersionCheck.VersionCheck.ServiceAddress = AddinSettings.UpdateServiceAddress;

      Assert.Equal(required, ZenneNia.Extentions.VersionCheck.VersionCheck.IsUpdateRequiredForCurrentBuild(package, minor, major, build));
    }

    [Fact]
    public void AnUnreachableServiceReportsNoUpdate()
    {
      // No server is started, so nothing listens on this port; the check must answer false rather
      // than throw.
      ZenneNia.Extentions.VersionCheck.VersionCheck.ServiceAddress = AddinSettings.UpdateServiceAddress;

      Assert.False(ZenneNia.Extentions.VersionCheck.VersionCheck.IsUpdateRequiredForCurrentBuild("ZenneNia", 0, 0, 0));
    }
  }
}
