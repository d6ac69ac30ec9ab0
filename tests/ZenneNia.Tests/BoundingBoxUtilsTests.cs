/*
 * Checks the TelveTor bounding-box helpers on plain Outline and XYZ values and on the box of wall
 * 2001 in duct-through-wall.xml. The helpers covered are growing an outline along a direction,
 * sorting two corners per coordinate, and finding where a line crosses an element's box.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.Geometry;
using Xunit;

namespace ZenneNia.Tests
{
  public class BoundingBoxUtilsTests
  {
    [Fact]
    public void OutlineGrowsByItsOwnDepthAlongTheDirection()
    {
      Outline outline = new Outline(new XYZ(0, 0, 0), new XYZ(4, 1, 3));

      // The outline is 1 deep along Y, so it grows by 1 towards -Y: its minimum Y moves from 0 to
      // -1. The direction's length of 2 does not set the amount, and the maximum corner stays put.
      BoundingBoxUtils.ExpandBBoxTwoTimes(ref outline, new XYZ(0, -2, 0), null);

      Assert.True(outline.MinimumPoint.IsAlmostEqualTo(new XYZ(0, -1, 0)));
      Assert.True(outline.MaximumPoint.IsAlmostEqualTo(new XYZ(4, 1, 3)));
    }

    [Fact]
    public void CornersAreSortedPerCoordinate()
    {
      XYZ min = new XYZ(5, -1, 2);
      XYZ max = new XYZ(1, 3, -2);

      // Each coordinate is sorted on its own. X gives 1 and 5, Y gives -1 and 3, and Z gives -2
      // and 2, so neither input point survives whole.
      BoundingBoxUtils.FixBBoxMinMax(ref min, ref max);

      Assert.True(min.IsAlmostEqualTo(new XYZ(1, -1, -2)));
      Assert.True(max.IsAlmostEqualTo(new XYZ(5, 3, 2)));
    }

    [Fact]
    public void LineEntersAndLeavesTheElementsBox()
    {
      Document document = TestModel.Open("duct-through-wall.xml").ActiveUIDocument.Document;
      Element wall = document.GetElement(new ElementId(2001));
      BoundingBoxXYZ box = wall.get_BoundingBox(null);

      // The unbound line runs along Y at X 10 and Z 5, inside the wall's X and Z range. The two
      // points come back in order, the one at the box's minimum Y first.
      List<XYZ> points = BoundingBoxUtils.GetBoundingBoxPointsOnCurve(wall, LineUtils.NewLineUnbound(new XYZ(10, 0, 5), XYZ.BasisY));

      Assert.Equal(2, points.Count);
      Assert.True(points[0].IsAlmostEqualTo(new XYZ(10, box.Min.Y, 5)));
      Assert.True(points[1].IsAlmostEqualTo(new XYZ(10, box.Max.Y, 5)));
      // The same line raised to Z 50 passes above the box, so the list is empty rather than null.
      Assert.Empty(BoundingBoxUtils.GetBoundingBoxPointsOnCurve(wall, LineUtils.NewLineUnbound(new XYZ(10, 0, 50), XYZ.BasisY)));
      Assert.True(BoundingBoxUtils.GetBoundingBoxMidPoint(wall).IsAlmostEqualTo((box.Min + box.Max) / 2));
    }
  }
}
