/*
 * Builds, for one room of rooms.xml, the data set that RoomWalls fills: one wall row per boundary
 * segment, plus hosted-object rows for the doors and windows on those walls. The first test checks
 * which openings qualify for each room. The second passes the wall rows to SetWallData and checks
 * the gross and net areas.
 */
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Xunit;
using ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses;

namespace ZenneNia.Tests
{
  /// <summary>
  /// The room wall tables the skirting rule cuts its boards with: an opening counts on the
  /// boundary segment of its wall only for the rooms it opens into.
  /// </summary>
  public class RoomWallsTests
  {
    /// <summary>
    /// Builds the four tables from RoomWalls' own structures. The windows table reuses the door
    /// structure, and it is renamed because a DataSet refuses two tables with the same name.
    /// </summary>
    private static DataSet Openings(UIApplication app, int roomId)
    {
      Document document = app.ActiveUIDocument.Document;
      var room = (SpatialElement)document.GetElement(new ElementId(roomId));
      var data = new DataSet();
      DataTable walls = RoomWalls.GetWallsDTStructure();
      DataTable doors = RoomWalls.GetDoorsDTStructure();
      DataTable windows = doors.Clone();
      windows.TableName = "Windows";
      DataTable hosted = RoomWalls.GetHostedObjectsDTStructure();
      data.Tables.AddRange(new[] { walls, doors, windows, hosted });
      // Fills the doors and windows tables with the model's instances of each category.
      RoomWalls.GetFamilyInstances(app, BuiltInCategory.OST_Doors, doors, null);
      RoomWalls.GetFamilyInstances(app, BuiltInCategory.OST_Windows, windows, null);
      int id = 1;
      // Segment ids start at 1. The same id goes to SetDistance2HostedObject and into the wall
      // row, which ties each hosted row to its segment.
      foreach (BoundarySegment segment in RoomWalls.GetBoundarySegments(room))
      {
        // The cast requires every boundary segment to come from a wall.
        var wall = (Wall)segment.Element;
        RoomWalls.SetDistance2HostedObject(app, hosted, doors, segment.Curve, wall, room, id, null);
        RoomWalls.SetDistance2HostedObject(app, hosted, windows, segment.Curve, wall, room, id, null);
        // The 10.0 is the height the areas are worked from, since the area test expects AreaBrutto
        // = Length * 10.0. The last value is the segment's length.
        walls.Rows.Add(id, room.Id.IntegerValue, room, wall.Id.IntegerValue, wall, null, null, null, 10.0, "Line", segment.Curve.Length);
        id++;
      }
      return data;
    }

    private static string[] Qualified(DataSet data)
    {
      // Keys of the qualifying rows as "HostId:HostedId", sorted so the comparison does not depend
      // on row order.
      return data.Tables["HostedObjects"].Select("Qualified = true")
        .Select(r => r["HostId"] + ":" + r["HostedId"]).OrderBy(s => s).ToArray();
    }

    [Fact]
    public void OpeningsCountOnTheirWallOnlyForTheRoomsTheyOpenInto()
    {
      UIApplication app = TestModel.Open("rooms.xml");

      // Room 801 gets window 1002 on wall 701 and door 1001 on wall 705, while room 802 gets only
      // the door. The window therefore counts for 801 alone, and the door counts for both rooms.
      Assert.Equal(new[] { "701:1002", "705:1001" }, Qualified(Openings(app, 801)));
      Assert.Equal(new[] { "705:1001" }, Qualified(Openings(app, 802)));
    }

    [Fact]
    public void NetWallAreaLeavesOutTheOpeningsOfTheRoom()
    {
      UIApplication app = TestModel.Open("rooms.xml");
      DataSet data = Openings(app, 802);
      // Only the columns are set up for SetWallData.
      var curves = new DataTable("RoomCurves");
      curves.Columns.Add("zaltezaId", typeof(int));
      curves.Columns.Add("AreaBrutto", typeof(double));
      curves.Columns.Add("AreaNetto", typeof(double));

      RoomWalls.SetWallData(app, data.Tables["Walls"], curves);

      DataRow interior = data.Tables["Walls"].Select("WallId = 705").Single();
      // The door's width times its height, in square feet, taken off the gross area.
      double door = 3.0019685039370079 * 7.0013123359580054;
      Assert.Equal((double)interior["Length"] * 10.0, (double)interior["AreaBrutto"], 6);
      Assert.Equal((double)interior["AreaBrutto"] - door, (double)interior["AreaNetto"], 6);
      DataRow outer = data.Tables["Walls"].Select("WallId = 703").Single();
      // Wall 703 has no opening counted for room 802, so its net area equals its gross area.
      Assert.Equal((double)outer["AreaBrutto"], (double)outer["AreaNetto"], 6);
    }
  }
}
