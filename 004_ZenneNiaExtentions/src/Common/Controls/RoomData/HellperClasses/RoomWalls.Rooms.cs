/*
 * Builds wall and boundary data for the selected rooms or spaces. Each kept boundary segment of a
 * room gets one wall row in internal units and one matching curve row in display units. The door,
 * window, generic model and ceiling tables are filled before the segment loop, because each wall's
 * hosted objects and its ceiling height are looked up in them. A running zaltezaId joins each wall
 * row to its curve row and to its hosted-object rows. SetWallData runs once all rows exist, and
 * its area results are then converted to display units with ToDisplay.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;
using ZenneNia.UnitUtilities;

namespace ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
{
    public partial class RoomWalls
    {
        /// <summary>
        /// The walls around the selected rooms or spaces (the selection's "ElementObject" column), as
        /// the tables Walls, HostedObjects, Doors, Windows, GenericModels, RoomCeilings (in internal
        /// units) and RoomCurves (a row per boundary segment of an element, lengths and areas in the
        /// project's display units) added to data (the C# form of the VB part's GetRoomsWalls1). The
        /// walls' height: LessWall the lower of the wall's and the room's, CeilingHeight the height
        /// of the ceiling over the room (the room's when it has none). False when nothing is selected.
        /// </summary>
        public static bool GetRoomsWalls(UIApplication uiApp, ref DataSet data, ref DataTable selection, WallCalculationMetod method)
        {
            // A null or empty selection returns false before any table in data is replaced.
            if (selection == null || selection.Rows.Count == 0)
                return false;
            Document document = uiApp.ActiveUIDocument.Document;
            DataTable walls = GetWallsDTStructure();
            DataTable doors = GetDoorsDTStructure();
            // Clone copies only the door table's columns, not its rows; the new name is required
            // because data keys its tables by name.
            DataTable windows = doors.Clone();
            windows.TableName = "Windows";
            DataTable genericModels = doors.Clone();
            genericModels.TableName = "GenericModels";
            DataTable hostedObjects = GetHostedObjectsDTStructure();
            DataTable ceilings = GetRoomCeilingsDTStructure();
            DataTable roomCurves = new DataTable("RoomCurves");
            roomCurves.Columns.Add("zaltezaId", typeof(int));
            roomCurves.Columns.Add("RoomId", typeof(int));
            roomCurves.Columns.Add("RoomNumber");
            roomCurves.Columns.Add("RoomUnboundedHeight", typeof(double));
            roomCurves.Columns.Add("CurveType", typeof(string));
            roomCurves.Columns.Add("Length", typeof(double));
            roomCurves.Columns.Add("ElementType", typeof(string));
            roomCurves.Columns.Add("WallId", typeof(int));
            roomCurves.Columns.Add("WallTypeName", typeof(string));
            roomCurves.Columns.Add("AreaBrutto", typeof(double));
            roomCurves.Columns.Add("AreaNetto", typeof(double));
            foreach (DataTable table in new[] { walls, hostedObjects, doors, windows, genericModels, ceilings, roomCurves })
            {
                // DataTableCollection.Add throws on a duplicate name, so an earlier run's table is
                // removed and a repeated call replaces it.
                if (data.Tables.Contains(table.TableName))
                    data.Tables.Remove(table.TableName);
                data.Tables.Add(table);
            }

            // These tables must be full before the loop: SetDistance2HostedObject matches
            // instances per wall against them, and GetWallHeight reads the ceilings table.
            GetFamilyInstances(uiApp, BuiltInCategory.OST_Doors, doors, null);
            GetFamilyInstances(uiApp, BuiltInCategory.OST_Windows, windows, null);
            GetFamilyInstances(uiApp, BuiltInCategory.OST_GenericModel, genericModels, null);
            GetRoomCeilings(uiApp, ceilings, null);

            // The id is never reset per room, so it is unique across the whole call: two rooms
            // with four and three kept segments get ids 1–4 and 5–7.
            int zaltezaId = 1;
            foreach (DataRow selected in selection.Rows)
            {
                // Rows whose ElementObject is not a SpatialElement are skipped without error.
                SpatialElement room = selected["ElementObject"] as SpatialElement;
                if (room == null)
                    continue;
                double roomHeight = SpatialElementUtils.GetUnboundedHeight(room);
                foreach (BoundarySegment segment in GetBoundarySegments(room))
                {
                    Element element = segment.Element;
                    // A segment with no element, a ModelLine element or no curve adds no rows and
                    // consumes no id.
                    if (element == null || element is ModelLine || segment.Curve == null)
                        continue;
                    DataRow wallRow = walls.NewRow();
                    DataRow curveRow = roomCurves.NewRow();
                    // Both rows get the same value before the post-increment, which is what pairs
                    // them.
                    wallRow["zaltezaId"] = curveRow["zaltezaId"] = zaltezaId++;
                    wallRow["RoomId"] = curveRow["RoomId"] = room.Id.IntegerValue;
                    wallRow["RoomElement"] = room;
                    curveRow["RoomNumber"] = room.Number;
                    wallRow["WallId"] = curveRow["WallId"] = element.Id.IntegerValue;
                    wallRow["WallElement"] = element;
                    curveRow["ElementType"] = element.GetType().FullName;
                    wallRow["CurveType"] = curveRow["CurveType"] = segment.Curve.GetType().FullName;
                    wallRow["Length"] = segment.Curve.Length;
                    wallRow["RoomUnboundedHeight"] = roomHeight;
                    // The curve row holds the length converted and rounded to three decimals,
                    // while the wall row keeps the raw internal length.
                    curveRow["Length"] = ToDisplay(document, segment.Curve.Length, UnitType.UT_Length);
                    curveRow["RoomUnboundedHeight"] = ToDisplay(document, roomHeight, UnitType.UT_Length);
                    XYZ start = segment.Curve.GetEndPoint(0), end = segment.Curve.GetEndPoint(1);
                    wallRow["LineStartX"] = start.X;
                    wallRow["LineStartY"] = start.Y;
                    wallRow["LineStartZ"] = start.Z;
                    wallRow["LineEndX"] = end.X;
                    wallRow["LineEndY"] = end.Y;
                    wallRow["LineEndZ"] = end.Z;
                    Wall wall = element as Wall;
                    if (wall != null)
                    {
                        if (wall.WallType != null)
                        {
                            wallRow["WallTypeId"] = wall.WallType.Id.IntegerValue;
                            wallRow["WallTypeElement"] = wall.WallType;
                            wallRow["WallTypeName"] = curveRow["WallTypeName"] = wall.WallType.Name;
                        }
                        // A null height leaves WallHeight as DBNull.
                        double? height = GetWallHeight(wall, room, roomHeight, ceilings, method);
                        if (height != null)
                            wallRow["WallHeight"] = height.Value;
                        foreach (DataTable instances in new[] { doors, windows, genericModels })
                            SetDistance2HostedObject(uiApp, hostedObjects, instances, segment.Curve, wall, room, (int)wallRow["zaltezaId"], null);
                    }
                    walls.Rows.Add(wallRow);
                    roomCurves.Rows.Add(curveRow);
                }
            }
            // Runs after both tables are complete, so it sees every row of every room.
            SetWallData(uiApp, walls, roomCurves);
            foreach (DataRow curveRow in roomCurves.Rows)
            {
                foreach (string column in new[] { "AreaBrutto", "AreaNetto" })
                {
                    // Only area cells that hold a value by now are converted; empty ones stay
                    // DBNull.
                    if (curveRow[column] != DBNull.Value)
                        curveRow[column] = ToDisplay(document, (double)curveRow[column], UnitType.UT_Area);
                }
            }
            return true;
        }

        /// <summary>
        /// LessWall gives the lower of the wall's user height and the room height, e.g. 10 and 8
        /// give 8, or the room height when the parameter is missing. CeilingHeight ignores the wall
        /// and uses the ceiling's bottom above the room level. Any other method gives the wall's
        /// own height, or null.
        /// </summary>
        private static double? GetWallHeight(Wall wall, SpatialElement room, double roomHeight, DataTable ceilings, WallCalculationMetod method)
        {
            Parameter parameter = wall.GetParameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM);
            // A missing parameter or a non-double parameter counts as no wall height.
            double? wallHeight = parameter != null && parameter.StorageType == StorageType.Double ? parameter.AsDouble() : (double?)null;
            if (method == WallCalculationMetod.LessWall)
                return wallHeight == null ? roomHeight : Math.Min(wallHeight.Value, roomHeight);
            if (method == WallCalculationMetod.CeilingHeight)
            {
                // Takes the first ceiling row for this room that holds an Element, in the order
                // GetRoomCeilings added the rows.
                Element ceiling = ceilings.Rows.Cast<DataRow>().Where(r => (int)r["RoomId"] == room.Id.IntegerValue).Select(r => r["CeilingElement"] as Element).FirstOrDefault(c => c != null);
                BoundingBoxXYZ box = ceiling == null ? null : ceiling.get_BoundingBox(null);
                Level level = room.Level;
                // E.g. a box Min.Z of 12 over a level at elevation 3 gives a height of 9; without
                // a box or level the room height is used.
                if (box != null && level != null)
                    return box.Min.Z - level.Elevation;
                return roomHeight;
            }
            return wallHeight;
        }

        private static double ToDisplay(Document document, double value, UnitType unitType)
        {
            // Converts from internal units to the document's display units for unitType, then
            // rounds to three decimals, e.g. 3.28084 becomes 3.281.
            return Math.Round(MyUnit.CovertFromAPI(document, unitType, value), 3);
        }
    }
}
