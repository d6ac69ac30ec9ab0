/*
 * Tests InputOutputUtilities' copy, move, exists and delete helpers in a temporary folder that is
 * removed even when an assert fails.
 */
using System;
using System.IO;
using TelveTor.Utilities;
using Xunit;

namespace ZenneNia.Tests
{
  /// <summary>
  /// One test runs the helpers in sequence, so each step works on the files left by the step before
  /// it.
  /// </summary>
  public class InputOutputUtilitiesTests
  {
    [Fact]
    public void CopyReplacesTheTargetAndMissingSourcesChangeNothing()
    {
      string folder = Path.Combine(Path.GetTempPath(), "t2-io-" + Guid.NewGuid().ToString("N"));
      string source = Path.Combine(folder, "sp_Walls.xml");
      // The target's "configs" folder is not created beforehand; the first copy succeeds without
      // it.
      string target = Path.Combine(folder, "configs", "sp_Walls.xml");
      try
      {
        Directory.CreateDirectory(folder);
        File.WriteAllText(source, "new");

        InputOutputUtilities.CopyFile(source, target);
        File.WriteAllText(source, "newer");
        InputOutputUtilities.CopyFile(source, target);
        // Copying from a missing source leaves the target with "newer".
        InputOutputUtilities.CopyFile(Path.Combine(folder, "missing.xml"), target);
        Assert.Equal("newer", File.ReadAllText(target));

        // The move goes onto a target that already exists, and the source is gone afterwards.
        InputOutputUtilities.MoveFile(source, target);
        Assert.False(InputOutputUtilities.FileExists(source));
        InputOutputUtilities.DeleteFile(target);
        // Deleting a file that no longer exists must not throw.
        InputOutputUtilities.DeleteFile(target);
        Assert.False(File.Exists(target));
      }
      finally
      {
        Directory.Delete(folder, true);
      }
    }
  }
}
