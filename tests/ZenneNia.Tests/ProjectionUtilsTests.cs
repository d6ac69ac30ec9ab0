/*
 * Checks ProjectionUtils on a 10 ft segment along x: projection to the nearest point,
 * perpendicular projection that gives null outside the segment, and projection onto a plane.
 */
using Autodesk.Revit.DB;
using TelveTor.Geometry;
using Xunit;

namespace ZenneNia.Tests
{
  public class ProjectionUtilsTests
  {
    /// <summary>
    /// From (0, 0, 0) to (10, 0, 0); shared by every test and never changed.
    /// </summary>
    private static readonly Line Segment = Line.CreateBound(new XYZ(0, 0, 0), new XYZ(10, 0, 0));

    [Fact]
    public void PointProjectsOntoTheNearestPointOfTheCurve()
    {
      Assert.True(ProjectionUtils.GetPointProjected(Segment, new XYZ(4, 3, 1)).IsAlmostEqualTo(new XYZ(4, 0, 0)));
      // Beyond the end of a bound line the end point is the nearest; an endless line has no end.
      Assert.True(ProjectionUtils.GetPointProjected(Segment, new XYZ(13, 2, 0)).IsAlmostEqualTo(new XYZ(10, 0, 0)));
      // Once unbound, the line extends past x = 10, so the foot of the perpendicular, (13, 0, 0),
      // is taken.
      Assert.True(ProjectionUtils.GetPointProjected(LineUtils.MakeLineUnbound(Segment), new XYZ(13, 2, 0)).IsAlmostEqualTo(new XYZ(13, 0, 0)));
    }

    [Fact]
    public void PerpendicularProjectionOnlyWithinTheSegment()
    {
      Assert.True(ProjectionUtils.GetPointProjectedPerpendicular(Segment, new XYZ(7, -2, 0)).IsAlmostEqualTo(new XYZ(7, 0, 0)));
      // x = -0.5 and x = 10.5 lie beyond the ends, so there is no perpendicular foot on the
      // segment and null comes back. GetPointProjected clamps to the end point instead.
      Assert.Null(ProjectionUtils.GetPointProjectedPerpendicular(Segment, new XYZ(-0.5, 1, 0)));
      Assert.Null(ProjectionUtils.GetPointProjectedPerpendicular(Segment, new XYZ(10.5, 1, 0)));
    }

    [Fact]
    public void PointProjectsAlongThePlaneNormal()
    {
      // A normal of (0, 0, 2) through (5, 5, 3) gives the plane z = 3.
      Plane plane = new Plane(new XYZ(0, 0, 2), new XYZ(5, 5, 3));

      // (1, 2, 9) moves along the normal by -6 to (1, 2, 3).
      Assert.True(ProjectionUtils.PointProjectionOnPlane(plane, new XYZ(1, 2, 9)).IsAlmostEqualTo(new XYZ(1, 2, 3)));
    }
  }
}
