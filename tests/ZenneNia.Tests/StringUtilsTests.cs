/*
 * Checks the string helpers: splitting a list, matching by prefix, and cleaning and validating
 * file names.
 */
using System.IO;
using System.Linq;
using TelveTor.Utilities;
using Xunit;

namespace ZenneNia.Tests
{
  public class StringUtilsTests
  {
    [Fact]
    public void ListIsSplitAtSemicolonsAndLineBreaks()
    {
      // Spaces around items, the empty entry between ";;" and the trailing line break all leave no
      // item, and null gives an empty list.
      Assert.Equal(new[] { "Rectangular Duct", "Duct 2", "Flex" },
        StringUtils.GetParsedStringData("Rectangular Duct; Duct 2;;\r\nFlex\n").ToArray());
      Assert.Empty(StringUtils.GetParsedStringData(null));
    }

    [Fact]
    public void CompareByLeftMatchesAPrefix()
    {
      Assert.True(StringUtils.CompareByLeft("M_SM_Legend Component Dimension 2", "M_SM_Legend Component Dimension"));
      Assert.False(StringUtils.CompareByLeft("M_SM_Legend", "M_SM_Legend Component Dimension"));
      // The match is case sensitive, and a null string never matches.
      Assert.False(StringUtils.CompareByLeft("m_sm_legend component dimension", "M_SM_Legend Component Dimension"));
      Assert.False(StringUtils.CompareByLeft(null, "M"));
    }

    [Fact]
    public void FileNamesLoseCharactersAFileNameCannotHold()
    {
      // The slash is replaced by an underscore, not dropped.
      Assert.Equal("Doors_Windows.xml", StringUtils.PrepareFileName("Doors/Windows.xml"));
      Assert.True(InputOutputUtilities.ValidateFileName("Walls 1"));
      Assert.False(InputOutputUtilities.ValidateFileName("a/b"));
      Assert.False(InputOutputUtilities.ValidateFileName("  "));
    }
  }
}
