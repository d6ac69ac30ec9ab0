/*
 * Checks the line, curve and vector helpers on small hand-built lines whose results can be worked
 * out by hand.
 */
using System;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using TelveTor.Geometry;
using Xunit;

namespace ZenneNia.Tests
{
  public class LineUtilsTests
  {
    [Fact]
    public void LineIsVerticalOnlyAlongZAndUndecidedWithoutLine()
    {
      Assert.Equal(TriState.True, LineUtils.IsLineVertical(Line.CreateBound(new XYZ(1, 2, 0), new XYZ(1, 2, -3))));
      // A top shifted by 0.01 over a rise of 3 already counts as not vertical; a missing line
      // gives UseDefault rather than False.
      Assert.Equal(TriState.False, LineUtils.IsLineVertical(Line.CreateBound(new XYZ(0, 0, 0), new XYZ(0.01, 0, 3))));
      Assert.Equal(TriState.UseDefault, LineUtils.IsLineVertical(null));
      Assert.True(CurveUtils.IsHorizontal(Line.CreateBound(new XYZ(0, 0, 2), new XYZ(3, 4, 2))));
    }

    [Fact]
    public void LengthenLineMovesEachEndOutwardByItsOwnDistance()
    {
      XYZ p0 = new XYZ(0, 0, 0);
      XYZ p1 = new XYZ(0, 4, 0);

      // The line runs along +Y from y = 0 to y = 4, so p0 moves back 1 to y = -1 and p1 moves on
      // 2.5 to y = 6.5.
      LineUtils.LengthenLine(ref p0, ref p1, 1, 2.5);

      Assert.True(p0.IsAlmostEqualTo(new XYZ(0, -1, 0)));
      Assert.True(p1.IsAlmostEqualTo(new XYZ(0, 6.5, 0)));
    }

    [Fact]
    public void UnboundLineRunsFromThePointAlongTheDirection()
    {
      // The second argument is a direction, not an end point: (0, 0, 5) comes back normalised as
      // BasisZ.
      Line line = LineUtils.NewLine(new XYZ(1, 1, 1), new XYZ(0, 0, 5), false);

      Assert.False(line.IsBound);
      Assert.True(line.Direction.IsAlmostEqualTo(XYZ.BasisZ));
      Assert.False(LineUtils.MakeLineUnbound(Line.CreateBound(new XYZ(0, 0, 0), new XYZ(2, 0, 0))).IsBound);
    }

    [Fact]
    public void LinesAreCollinearWhenParallelEitherWay()
    {
      Line wall = Line.CreateBound(new XYZ(0, 0, 0), new XYZ(20, 0, 0));

      // This line is offset by 0.2 in Y and 3 in Z and runs the other way, yet it still counts, so
      // the check compares directions rather than requiring a shared line.
      Assert.True(CurveUtils.IsCollinearCurves(Line.CreateBound(new XYZ(5, 0.2, 3), new XYZ(1, 0.2, 3)), wall));
      Assert.False(CurveUtils.IsCollinearCurves(Line.CreateBound(new XYZ(10, -5, 5), new XYZ(10, 5, 5)), wall));
      Assert.False(CurveUtils.IsCollinearCurves(wall, null));
    }

    [Fact]
    public void VectorsOfCurvesAndSlopes()
    {
      Line line = Line.CreateBound(new XYZ(0, 0, 0), new XYZ(3, 4, 12));

      // (3, 4, 12) has length 13; the XY version drops Z and divides (3, 4) by its length 5.
      Assert.True(VectorUtils.GetVectorOfCurve(line).IsAlmostEqualTo(new XYZ(3, 4, 12) / 13));
      Assert.True(VectorUtils.GetVectorOfCurveByXY(line).IsAlmostEqualTo(new XYZ(0.6, 0.8, 0)));
      // Turning +Y a quarter turn about Z gives -X.
      Assert.True(VectorUtils.RotateVectorAroundZ(XYZ.BasisY, Math.PI / 2).IsAlmostEqualTo(XYZ.BasisX.Negate()));
      // A roof rising along +X: its normal leans back against X, the way up runs along +X.
      XYZ up = VectorUtils.GetSlopeVector(XYZ.Zero, new XYZ(-1, 0, 1));
      Assert.True(up.IsAlmostEqualTo(new XYZ(1, 0, 1).Normalize()));
      // A normal pointing straight up belongs to a flat face with no uphill direction, so the
      // result is null.
      Assert.Null(VectorUtils.GetSlopeVector(XYZ.Zero, XYZ.BasisZ));
    }
  }
}
