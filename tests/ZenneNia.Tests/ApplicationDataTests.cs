/*
 * Points ApplicationData.Folder at a new temporary folder for each test, then puts the old value
 * back and deletes the folder in Dispose. Because the folder is static state, every test class
 * that changes it has to be in the "ApplicationData" collection, where xUnit does not run tests in
 * parallel. The tests check that a configuration is read back or falls back to its defaults, that
 * file names are built and their folders created under Folder, and that renaming and copying
 * behave as expected.
 */
using System;
using System.IO;
using Xunit;
using ZenneNia.Extentions.BID.WallJoins.Configuration;
using ZenneNia.Extentions.BID.WallJoins.Enums;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>The add-in's settings files, kept in a temporary folder for each test.</summary>
  [Collection("ApplicationData")]
  public class ApplicationDataTests : IDisposable
  {
    /// <summary>
    /// xUnit creates a new instance for each test, so each test gets its own folder; the "N" format
    /// gives a GUID without dashes.
    /// </summary>
    private readonly string folder = Path.Combine(Path.GetTempPath(), "core2-appdata-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// This initializer runs before the constructor body changes Folder, so it holds the value that
    /// Dispose restores.
    /// </summary>
    private readonly string savedFolder = ApplicationData.Folder;

    public ApplicationDataTests()
    {
      ApplicationData.Folder = folder;
    }

    public void Dispose()
    {
      ApplicationData.Folder = savedFolder;
      if (Directory.Exists(folder))
        Directory.Delete(folder, true);
    }

    [Fact]
    public void WallJoinGapIsReadBackAndAMissingOrBrokenFileGivesTheDefaults()
    {
      // No file has been written yet, so GetConfiguration gives the default shortening type.
      Assert.Equal(WallShorteningType.AtBothEnds, WallJoinsConfiguration.GetConfiguration().ShorteringType);

      ApplicationData.SerializeXml(new WallJoinsConfiguration { ShorteringType = WallShorteningType.AtStartPoint, GapDistanceInFeet = 0.25 }, "WallJoinsConfiguration.xml");
      WallJoinsConfiguration read = WallJoinsConfiguration.GetConfiguration();
      Assert.Equal(WallShorteningType.AtStartPoint, read.ShorteringType);
      Assert.Equal(0.25, read.GapDistanceInFeet);

      // A file cut off after its opening tag makes GetConfiguration return the defaults, so the
      // gap is 0. DeserializeXml itself lets the parse error out; ThrowsAny also accepts exception
      // types derived from InvalidOperationException.
      File.WriteAllText(Path.Combine(folder, "WallJoinsConfiguration.xml"), "<WallJoinsConfiguration>");
      Assert.Equal(0, WallJoinsConfiguration.GetConfiguration().GapDistanceInFeet);
      Assert.ThrowsAny<InvalidOperationException>(() => ApplicationData.DeserializeXml(typeof(WallJoinsConfiguration), "WallJoinsConfiguration.xml"));
    }

    [Fact]
    public void NamesAreUnderTheFolderAndTheDeleteActionRemovesTheFile()
    {
      // GetFileName joins the relative name to Folder and creates the missing directories, as the
      // next asserts check.
      string path = ApplicationData.GetFileName(Path.Combine("SortingFilters", "Walls", "a.xml"));
      Assert.Equal(Path.Combine(folder, "SortingFilters", "Walls", "a.xml"), path);
      Assert.True(Directory.Exists(Path.GetDirectoryName(path)));

      File.WriteAllText(path, "x");
      // With FileExistsAction.None the existing file is kept; passing true on the next call
      // deletes it.
      Assert.Equal(path, ApplicationData.GetFileName(Path.Combine("SortingFilters", "Walls", "a.xml"), ApplicationData.FileExistsAction.None));
      Assert.True(File.Exists(path));
      ApplicationData.GetFileName(Path.Combine("SortingFilters", "Walls", "a.xml"), true);
      Assert.False(File.Exists(path));
      // Reading a name whose file is gone gives null, not an exception.
      Assert.Null(ApplicationData.DeserializeXml(typeof(WallJoinsConfiguration), Path.Combine("SortingFilters", "Walls", "a.xml")));
    }

    [Fact]
    public void RenameReplacesTheTargetAndACopyOfAMissingSourceLeavesNoStaleFile()
    {
      File.WriteAllText(ApplicationData.GetFileName("old.xml"), "old");
      File.WriteAllText(ApplicationData.GetFileName("new.xml"), "new");
      // The target already exists and is replaced: new.xml ends up holding "old".
      ApplicationData.RenameFile("old.xml", "new.xml");
      Assert.False(File.Exists(Path.Combine(folder, "old.xml")));
      Assert.Equal("old", File.ReadAllText(Path.Combine(folder, "new.xml")));

      // CopyFile2IsolatedStorage returns the path of the copy. The second call, whose source is
      // missing, reuses the target name "tmp.html", and the returned path must not still hold the
      // earlier copy.
      string copy = ApplicationData.CopyFile2IsolatedStorage(Path.Combine(folder, "new.xml"), "tmp.html");
      Assert.Equal("old", File.ReadAllText(copy));
      Assert.False(File.Exists(ApplicationData.CopyFile2IsolatedStorage(Path.Combine(folder, "missing.htm"), "tmp.html")));
    }
  }
}
