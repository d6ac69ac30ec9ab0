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
  /// <summary>A3: the version check asks the update service at the address of the add-in's settings.</summary>
  [Collection("Dialogs")]
  public class VersionCheckTests : IDisposable
  {
    private readonly int port;
    private readonly UpdateServer server;

    public VersionCheckTests()
    {
      var probe = new TcpListener(IPAddress.Loopback, 0);
      probe.Start();
      port = ((IPEndPoint)probe.LocalEndpoint).Port;
      probe.Stop();
      server = new UpdateServer(port, new Dictionary<string, string> { { "ZenneNia", "1205_20112345" }, { "Old", "0000_20110000" }, { "Odd", "12.5" } });
      AddinSettings.UpdateServiceAddress = "http://127.0.0.1:" + port + "/SoftwareInformation.asmx";
    }

    public void Dispose()
    {
      AddinSettings.UpdateServiceAddress = null;
      server.Dispose();
    }

    [Fact]
    public void TheCommandReportsTheNewerBuildThatTheServiceNames()
    {
      string shown = null;
      OpenDialog.Answer<Form>(form => { shown = form.Text; form.Close(); });
      string message = "";

      Result result = new VersionCheckCommand().Execute(Session.CreateCommandData(TestModel.Open("sample.xml")), ref message, new ElementSet());

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal("ZenneNia", shown);
    }

    [Theory]
    [InlineData("ZenneNia", 5, 12, 12345, false)]
    [InlineData("ZenneNia", 4, 12, 12345, true)]
    [InlineData("ZenneNia", 5, 12, 12344, true)]
    [InlineData("Old", 5, 12, 12344, false)]
    [InlineData("Odd", 0, 0, 0, false)]
    [InlineData("Unknown", 0, 0, 0, false)]
    public void AnUpdateIsRequiredForAHigherMinorOrBuildOnly(string package, int minor, int major, int build, bool required)
    {
      ZenneNia.Extentions.VersionCheck.VersionCheck.ServiceAddress = AddinSettings.UpdateServiceAddress;

      Assert.Equal(required, ZenneNia.Extentions.VersionCheck.VersionCheck.IsUpdateRequiredForCurrentBuild(package, minor, major, build));
    }

    [Fact]
    public void AnUnreachableServiceReportsNoUpdate()
    {
      server.Dispose();
      ZenneNia.Extentions.VersionCheck.VersionCheck.ServiceAddress = AddinSettings.UpdateServiceAddress;

      Assert.False(ZenneNia.Extentions.VersionCheck.VersionCheck.IsUpdateRequiredForCurrentBuild("ZenneNia", 0, 0, 0));
    }
  }
}
