/*
 * Checks the intersection helpers against known geometry: a duct line through a wall in
 * duct-through-wall.xml, a line against a plane, and pairs of lines. Bound and unbound lines are
 * mixed to show which helpers stop at segment ends and which treat a line as endless.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.Geometry;
using Xunit;

namespace ZenneNia.Tests
{
  public class IntersectionUtilsTests
  {
    [Fact]
    public void DuctLineCrossesBothFacesOfTheWall()
    {
      UIApplication application = TestModel.Open("duct-through-wall.xml");
      Document document = application.ActiveUIDocument.Document;
      Element wall = document.GetElement(new ElementId(2001));
      Line duct = (Line)LocationUtils.GetLocationCurveCurve(document.GetElement(new ElementId(5001)));
      // Passed by ref and filled by the call; here it ends up holding two faces, as many as there
      // are points.
      List<Face> faces = null;

      List<XYZ> points = IntersectionUtils.FindIntersectionsMethod(duct, wall, ref faces, application);

      Assert.Equal(2, points.Count);
      Assert.Equal(2, faces.Count);
      // Both points have x = 10 and z = 5, so the duct runs along Y and meets the wall's faces at
      // y = -0.328084 and y = 0.328084.
      Assert.Contains(points, p => p.IsAlmostEqualTo(new XYZ(10, -0.328084, 5), 1e-5));
      Assert.Contains(points, p => p.IsAlmostEqualTo(new XYZ(10, 0.328084, 5), 1e-5));
      // A segment that ends inside the wall crosses one face only.
      Line half = LineUtils.NewLineBound(new XYZ(10, -5, 5), new XYZ(10, 0, 5));
      // Running from y = -5 to y = 0, the segment reaches the face at y = -0.328084 but stops
      // short of the one at +0.328084.
      Assert.Single(IntersectionUtils.FindIntersectionsLineBoundsCurves(half, wall));
    }

    [Fact]
    public void LineMeetsPlaneUnlessParallel()
    {
      // The arguments run plane normal, plane point, line point, line direction: the plane x = 3
      // meets the line from the origin along (1, 1, 0) at (3, 3, 0).
      XYZ point = IntersectionUtils.LinePlaneIntersection(XYZ.BasisX, new XYZ(3, 0, 0), new XYZ(0, 0, 0), new XYZ(1, 1, 0));
      Assert.True(point.IsAlmostEqualTo(new XYZ(3, 3, 0)));
      // A line along Y is parallel to the plane x = 3, so no point exists and the result is null.
      Assert.Null(IntersectionUtils.LinePlaneIntersection(XYZ.BasisX, new XYZ(3, 0, 0), new XYZ(0, 0, 0), new XYZ(0, 1, 0)));
      // The line is taken as endless: the plane lies beyond the segment's end.
      Line segment = Line.CreateBound(new XYZ(0, 0, 0), new XYZ(0, 0, 1));
      Assert.True(IntersectionUtils.LinePlaneIntersection(new Plane(XYZ.BasisZ, new XYZ(0, 0, 4)), segment).IsAlmostEqualTo(new XYZ(0, 0, 4)));
    }

    [Fact]
    public void LinesMeetOnlyWithinTheirSegments()
    {
      Line a = Line.CreateBound(new XYZ(0, 0, 0), new XYZ(10, 0, 0));
      Line b = Line.CreateBound(new XYZ(4, -2, 0), new XYZ(4, 3, 0));

      Assert.True(IntersectionUtils.GetLinesIntersectionPoint(a, b).IsAlmostEqualTo(new XYZ(4, 0, 0)));
      // x = 12 lies past a's end at x = 10, so the bound segments miss; once a is made unbound,
      // the same crossing is found at (12, 0, 0).
      Assert.Null(IntersectionUtils.GetLinesIntersectionPoint(a, Line.CreateBound(new XYZ(12, -2, 0), new XYZ(12, 3, 0))));
      Assert.True(IntersectionUtils.GetLinesIntersectionPoint(LineUtils.MakeLineUnbound(a), Line.CreateBound(new XYZ(12, -2, 0), new XYZ(12, 3, 0)))
        .IsAlmostEqualTo(new XYZ(12, 0, 0)));
      // Lines that pass above each other, and parallel lines, do not meet.
      Assert.Null(IntersectionUtils.GetLinesIntersectionPoint(a, Line.CreateBound(new XYZ(4, -2, 1), new XYZ(4, 3, 1))));
      Assert.Null(IntersectionUtils.GetCurvesIntersectionPoint(a, Line.CreateBound(new XYZ(0, 1, 0), new XYZ(10, 1, 0))));
    }
  }
}
