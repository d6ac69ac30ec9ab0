/*
 * Tests the network licence helpers in two classes. NetworkLicenseExpirationTests passes IsExpired
 * and IsMaxLicenseCheckoutTimePassed times offset in hours from now. NetworkLicenseLocationTests
 * points ApplicationData.Folder at a temp folder and stores or installs a licence location. It
 * then checks the path OpenUserLicense derives from it and the messages CheckLicensePath gives for
 * missing, empty, locked and usable paths.
 */
using System;
using System.IO;
using Tallenex.Mui;
using Xunit;
using ZenneNia.NetworkLicense.Classes;
using ZenneNia.NetworkLicense.Classes.Util;
using ZenneNia.NetworkLicense.SoftwarePotentialTools;

namespace ZenneNia.Tests
{
  public class NetworkLicenseExpirationTests
  {
    /// <summary>
    /// The arguments are hours from now for the licence file's date, the last run and the
    /// valid-until date.
    /// </summary>
    [Theory]
    [InlineData(-2, -1, 24 * 30, false)]      // valid
    [InlineData(-2, -1, -1, true)]            // valid-until date passed
    [InlineData(-2, 48, 24 * 30, true)]       // last run more than a day ahead of now: clock set back
    [InlineData(-24, -72, 24 * 30, true)]     // licence file more than a day newer than the last run
    [InlineData(2, -1, 24 * 30, true)]        // licence file dated in the future
    public void IsExpired(int fileHours, int lastRunHours, int validUntilHours, bool expired)
    {
      // A single snapshot of now keeps the three times at exact offsets from one another.
      var now = DateTime.Now;
      Assert.Equal(expired, NetworkLicenseExpirationManager.IsExpired(now.AddHours(fileHours), now.AddHours(lastRunHours), now.AddHours(validUntilHours)));
    }

    [Fact]
    public void MaxCheckoutTime()
    {
      // Checked out 5 hours ago against a 4-hour limit counts as passed; 3 hours ago does not.
      Assert.True(NetworkLicenseExpirationManager.IsMaxLicenseCheckoutTimePassed(DateTime.Now.AddHours(-5), TimeSpan.FromHours(4)));
      Assert.False(NetworkLicenseExpirationManager.IsMaxLicenseCheckoutTimePassed(DateTime.Now.AddHours(-3), TimeSpan.FromHours(4)));
    }
  }

  // One class: the settings folder (ApplicationData.Folder) is process-wide.
  public class NetworkLicenseLocationTests : IDisposable
  {
    /// <summary>
    /// A fresh folder for each test: the settings go in its settings subfolder and the licence
    /// locations sit beside them.
    /// </summary>
    private readonly string temp = Path.Combine(Path.GetTempPath(), "NetworkLicenseTests-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Field initializers run before the constructor body, so this holds the folder that was in
    /// force before the test.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    public NetworkLicenseLocationTests()
    {
      Directory.CreateDirectory(temp);
      ApplicationData.Folder = Path.Combine(temp, "settings");
    }

    public void Dispose()
    {
      ApplicationData.Folder = savedFolder;
      Directory.Delete(temp, true);
    }

    /// <summary>
    /// This hint is appended to the not-found messages; the locked-file message below carries none.
    /// </summary>
    private static string MakeSure => "\n" + Localization.GetString("messageMakeSureValidLicenseFileExist");

    [Fact]
    public void SetLocationIsReadBackAndNamesThePackagesLicenceFile()
    {
      var location = Path.Combine(temp, "licences");
      var manager = new NetworkLicenseLocationManager();

      manager.SetNetworkLicenceLocation(location);

      Assert.Equal(location, manager.GetNetworkLicenceLocation());
      // With no InstalledPackage.xml in the fresh settings folder, the licence file is named
      // ZenneNiaExtentions.lic.
      Assert.Equal(Path.Combine(location, "ZenneNiaExtentions.lic"), NetworkLicenseManager.OpenUserLicense().LicensePath);
    }

    [Fact]
    public void DefaultLocationComesFromTheInstallArguments()
    {
      var location = Path.Combine(temp, "from installer");
      // The quoted LicenceLocation value, spaces included, is taken from the install arguments;
      // the package name "Test Package" yields TestPackage.lic without the space.
      ApplicationData.SerializeXml(new InstalledPackage { Name = "Test Package", InstallArgs = "A=1 LicenceLocation=\"" + location + "\"" }, "InstalledPackage.xml");

      // The default is both returned and stored, so a new manager reads it back.
      Assert.Equal(location, new NetworkLicenseLocationManager().SetDefaultNetworkLicenceLocation());

      Assert.Equal(location, new NetworkLicenseLocationManager().GetNetworkLicenceLocation());
      Assert.Equal(Path.Combine(location, "TestPackage.lic"), NetworkLicenseManager.OpenUserLicense().LicensePath);
    }

    [Fact]
    public void CheckLicensePathRefusesWhatCantBeUsed()
    {
      string message;
      var missingFile = Path.Combine(temp, "missing.lic");
      Assert.False(NetworkLicenseLocationManager.CheckLicensePath(missingFile, out message));
      // A missing file's message carries the file name and its folder, followed by the hint.
      Assert.Equal(string.Format(Localization.GetString("messageCantFindLicenceFile"), "missing.lic", temp) + MakeSure, message);
      Assert.Contains(temp, message);

      var missingFolder = Path.Combine(temp, "nowhere");
      Assert.False(NetworkLicenseLocationManager.CheckLicensePath(Path.Combine(missingFolder, "a.lic"), out message));
      Assert.Equal(string.Format(Localization.GetString("messageCantFindLocation"), missingFolder) + MakeSure, message);

      // An empty path is refused too; its message is not checked.
      Assert.False(NetworkLicenseLocationManager.CheckLicensePath("", out message));

      var licence = Path.Combine(temp, "a.lic");
      File.WriteAllText(licence, "licence");
      // Holding the file open with FileShare.None makes it count as in use; that message names
      // only the file and adds no hint.
      using (File.Open(licence, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
      {
        Assert.False(NetworkLicenseLocationManager.CheckLicensePath(licence, out message));
        Assert.Equal(string.Format(Localization.GetString("messageLicenceFileIsBeingUsed"), "a.lic"), message);
      }
    }

    [Fact]
    public void CheckLicensePathAcceptsAnExistingUnlockedFile()
    {
      var licence = Path.Combine(temp, "a.lic");
      File.WriteAllText(licence, "licence");

      // An existing file that nothing holds open passes, with an empty message.
      Assert.True(NetworkLicenseLocationManager.CheckLicensePath(licence, out string message));
      Assert.Equal("", message);
    }
  }
}
