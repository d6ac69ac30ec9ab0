/*
 * Checks DoubleUtilities parsing, rounding to a step, and near-equality of doubles.
 */
using TelveTor.Utilities;
using Xunit;

namespace ZenneNia.Tests
{
  public class DoubleUtilitiesTests
  {
    [Theory]
    [InlineData("12.5", 12.5)]
    [InlineData(" 12,5 ", 12.5)]
    [InlineData("-3", -3)]
    [InlineData("1e-3", 0.001)]
    public void PlainNumbersParseWithPointOrComma(string text, double expected)
    {
      double value;
      Assert.True(DoubleUtilities.TryParse(text, out value));
      Assert.Equal(expected, value, 10);
    }

    [Theory]
    [InlineData("12 mm")]
    [InlineData("")]
    [InlineData(null)]
    [InlineData("1.000,5")]
    public void TextThatIsNotAPlainNumberIsRefused(string text)
    {
      double value;
      Assert.False(DoubleUtilities.TryParse(text, out value));
    }

    [Fact]
    public void RoundingAndEquality()
    {
      Assert.Equal(350, DoubleUtilities.RoundOff(347, 10));
      // Halves round up: 345 goes to 350, while 344.9 goes down to 340.
      Assert.Equal(350, DoubleUtilities.RoundOff(345, 10));
      Assert.Equal(340, DoubleUtilities.RoundOff(344.9, 10));
      Assert.True(DoubleUtilities.IsDoublesEqual(0.1 + 0.2, 0.3));
      // The tolerance absorbs the rounding error in 0.1 + 0.2 but not a gap of 0.00001.
      Assert.False(DoubleUtilities.IsDoublesEqual(1, 1.00001));
    }
  }
}
