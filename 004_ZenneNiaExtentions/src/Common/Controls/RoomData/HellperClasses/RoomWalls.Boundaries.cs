using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
{
    /// <summary>
    /// The walls around rooms and spaces and the openings in them, as tables: a row per boundary
    /// segment (Walls), per door, window or generic model (Doors schema), per opening found on a
    /// segment's wall (HostedObjects), per ceiling over a room, and per unhosted element standing in
    /// a room (NotHosted). Lengths and points are in internal units (feet).
    /// </summary>
    public partial class RoomWalls
    {
        private const double Tolerance = 0.001;

        public static DataTable GetWallsDTStructure()
        {
            DataTable table = new DataTable("Walls");
            table.Columns.Add("zaltezaId", typeof(int));
            table.Columns.Add("RoomId", typeof(int));
            table.Columns.Add("RoomElement", typeof(object));
            table.Columns.Add("WallId", typeof(int));
            table.Columns.Add("WallElement", typeof(object));
            table.Columns.Add("WallTypeId", typeof(int));
            table.Columns.Add("WallTypeElement", typeof(object));
            table.Columns.Add("WallTypeName");
            table.Columns.Add("WallHeight", typeof(double));
            table.Columns.Add("CurveType");
            table.Columns.Add("Length", typeof(double));
            table.Columns.Add("RoomUnboundedHeight", typeof(double));
            foreach (string axis in new[] { "X", "Y", "Z" })
            {
                table.Columns.Add("LineStart" + axis, typeof(double));
                table.Columns.Add("LineEnd" + axis, typeof(double));
            }
            table.Columns.Add("AreaBrutto", typeof(double));
            table.Columns.Add("AreaNetto", typeof(double));
            return table;
        }

        /// <summary>Doors; windows and generic models use clones of the same schema.</summary>
        public static DataTable GetDoorsDTStructure()
        {
            DataTable table = new DataTable("Doors");
            table.Columns.Add("Id", typeof(int));
            table.Columns.Add("ElementObject", typeof(object));
            table.Columns.Add("HostId", typeof(int));
            table.Columns.Add("FromRoomUid");
            table.Columns.Add("ToRoomUid");
            table.Columns.Add("RoomUid");
            table.Columns.Add("Width", typeof(double));
            table.Columns.Add("Height", typeof(double));
            return table;
        }

        public static DataTable GetHostedObjectsDTStructure()
        {
            DataTable table = new DataTable("HostedObjects");
            table.Columns.Add("zaltezaId", typeof(int));
            table.Columns.Add("HostId", typeof(int));
            table.Columns.Add("HostedId", typeof(int));
            table.Columns.Add("HostedElement", typeof(object));
            table.Columns.Add("Distance", typeof(double));
            table.Columns.Add("Width", typeof(double));
            table.Columns.Add("Height", typeof(double));
            table.Columns.Add("Qualified", typeof(bool));
            return table;
        }

        public static DataTable GetRoomCeilingsDTStructure()
        {
            DataTable table = new DataTable("RoomCeilings");
            table.Columns.Add("RoomId", typeof(int));
            table.Columns.Add("RoomUid");
            table.Columns.Add("CeilingId", typeof(int));
            table.Columns.Add("CeilingElement", typeof(object));
            return table;
        }

        /// <summary>Opening width and height of a door or window (instance value, else its type's); 0 when missing.</summary>
        public static void GetWidthAndHeight(FamilyInstance familyInstance, ref double width, ref double height)
        {
            width = 0;
            height = 0;
            if (familyInstance == null) return;
            width = ParameterUtils.GetParameterValueAsDoubleNotNullable(ParameterUtils.GetParameter_InstanceOrType(familyInstance, BuiltInParameter.FAMILY_WIDTH_PARAM));
            height = ParameterUtils.GetParameterValueAsDoubleNotNullable(ParameterUtils.GetParameter_InstanceOrType(familyInstance, BuiltInParameter.FAMILY_HEIGHT_PARAM));
        }

        /// <summary>
        /// The opening's size as it cuts the boundary of the room, and the height (Z) of its
        /// bottom; an opening that touches neither the room nor the wall gives width 0.
        /// </summary>
        public static void GetWidthAndHeightInWall(Wall wall, FamilyInstance familyInstance, SpatialElement room, ref double width, ref double height,
            DataRow wallRow, ref double? pointZ, int roundDigits)
        {
            GetWidthAndHeight(familyInstance, ref width, ref height);
            LocationPoint location = familyInstance.Location as LocationPoint;
            if (location == null)
            {
                width = 0;
                return;
            }
            if (room != null && !Touches(familyInstance, room) && !(familyInstance.Host is Wall host && wall != null && host.Id == wall.Id))
                width = 0;
            width = Math.Round(width, roundDigits + 3);
            height = Math.Round(height, roundDigits + 3);
            pointZ = location.Point.Z;
        }

        /// <summary>Fills the table with the instances of the category in the document (or the linked one).</summary>
        public static void GetFamilyInstances(UIApplication uiApp, BuiltInCategory category, DataTable table, Document linkedDocument)
        {
            Document document = linkedDocument ?? uiApp.ActiveUIDocument.Document;
            foreach (FamilyInstance instance in new FilteredElementCollector(document).OfCategory(category).WhereElementIsNotElementType().OfType<FamilyInstance>())
            {
                double width = 0, height = 0;
                GetWidthAndHeight(instance, ref width, ref height);
                DataRow row = table.NewRow();
                row["Id"] = instance.Id.IntegerValue;
                row["ElementObject"] = instance;
                if (instance.Host != null) row["HostId"] = instance.Host.Id.IntegerValue;
                SetRoomUids(row, instance);
                row["Width"] = width;
                row["Height"] = height;
                table.Rows.Add(row);
            }
        }

        /// <summary>Adds the curtain walls to the windows table: a curtain wall is an opening as wide as it is long.</summary>
        public static void GetCurtainWalls(UIApplication uiApp, DataTable windows, Document linkedDocument)
        {
            Document document = linkedDocument ?? uiApp.ActiveUIDocument.Document;
            foreach (Wall wall in new FilteredElementCollector(document).OfClass(typeof(Wall)).Cast<Wall>())
            {
                if (wall.WallType == null || wall.WallType.Kind != WallKind.Curtain) continue;
                LocationCurve location = wall.Location as LocationCurve;
                if (location == null) continue;
                DataRow row = windows.NewRow();
                row["Id"] = wall.Id.IntegerValue;
                row["ElementObject"] = wall;
                XYZ middle = location.Curve.Evaluate(0.5, true);
                Room room = document.GetRoomAtPoint(new XYZ(middle.X, middle.Y, middle.Z + 0.1));
                if (room != null) row["RoomUid"] = room.UniqueId;
                row["Width"] = location.Curve.Length;
                row["Height"] = ParameterUtils.GetParameterValueAsDoubleNotNullable(wall.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM));
                windows.Rows.Add(row);
            }
        }

        /// <summary>Each ceiling with the room under its middle.</summary>
        public static void GetRoomCeilings(UIApplication uiApp, DataTable table, Document linkedDocument)
        {
            Document document = linkedDocument ?? uiApp.ActiveUIDocument.Document;
            foreach (Element ceiling in new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_Ceilings).WhereElementIsNotElementType())
            {
                BoundingBoxXYZ box = ceiling.get_BoundingBox(null);
                if (box == null) continue;
                XYZ under = new XYZ((box.Min.X + box.Max.X) / 2, (box.Min.Y + box.Max.Y) / 2, box.Min.Z - 0.1);
                Room room = document.GetRoomAtPoint(under);
                if (room == null) continue;
                table.Rows.Add(room.Id.IntegerValue, room.UniqueId, ceiling.Id.IntegerValue, ceiling);
            }
        }

        /// <summary>The boundary loops of the room or space, in the older array form.</summary>
        public static BoundarySegmentArrayArray GetBoundarySegmentArrayArray(SpatialElement spatialElement)
        {
            BoundarySegmentArrayArray loops = new BoundarySegmentArrayArray();
            foreach (IList<BoundarySegment> loop in spatialElement.GetBoundarySegments(new SpatialElementBoundaryOptions()))
            {
                BoundarySegmentArray segments = new BoundarySegmentArray();
                foreach (BoundarySegment segment in loop) segments.Append(segment);
                loops.Append(segments);
            }
            return loops;
        }

        /// <summary>All boundary segments of the room or space, loop after loop.</summary>
        public static List<BoundarySegment> GetBoundarySegments(SpatialElement spatialElement)
        {
            return spatialElement.GetBoundarySegments(new SpatialElementBoundaryOptions()).SelectMany(loop => loop).ToList();
        }

        /// <summary>The boundary curves in boundary order; with a wall, only the curves that wall bounds.</summary>
        public static List<Curve> GetBoundaryCurves(SpatialElement spatialElement, Wall wall = null)
        {
            return GetBoundarySegments(spatialElement)
                .Where(s => wall == null || (s.Element != null && s.Element.Id == wall.Id))
                .Select(s => s.Curve).ToList();
        }

        /// <summary>The boundary curve nearest to the point (in plan).</summary>
        public static Curve GetBoundaryCurveAtPointNearest(SpatialElement spatialElement, XYZ point)
        {
            Curve nearest = null;
            double best = double.MaxValue;
            foreach (Curve curve in GetBoundaryCurves(spatialElement))
            {
                XYZ flat = new XYZ(point.X, point.Y, curve.GetEndPoint(0).Z);
                double distance = curve.Distance(flat);
                if (distance < best)
                {
                    best = distance;
                    nearest = curve;
                }
            }
            return nearest;
        }

        /// <summary>
        /// One line over the whole stretch the wall bounds the room: from the first to the last point
        /// of its boundary curves along their direction; null when the wall does not bound it.
        /// </summary>
        public static Line GetBoundaryLineFull(SpatialElement spatialElement, Wall wall)
        {
            List<Curve> curves = GetBoundaryCurves(spatialElement, wall).Where(c => c is Line).ToList();
            if (curves.Count == 0) return null;
            XYZ start = curves[0].GetEndPoint(0);
            XYZ direction = (curves[0].GetEndPoint(1) - start).Normalize();
            List<XYZ> points = curves.SelectMany(c => new[] { c.GetEndPoint(0), c.GetEndPoint(1) }).ToList();
            XYZ first = points.OrderBy(p => (p - start).DotProduct(direction)).First();
            XYZ last = points.OrderBy(p => (p - start).DotProduct(direction)).Last();
            return first.DistanceTo(last) < Tolerance ? null : Line.CreateBound(first, last);
        }

        /// <summary>
        /// For the instances of the table hosted by the wall, a HostedObjects row for this boundary
        /// segment: their distance from the segment start and whether they lie on the segment and
        /// open into the room or space (Qualified).
        /// </summary>
        public static void SetDistance2HostedObject(UIApplication uiApp, DataTable hostedObjects, DataTable instances, Curve curve, Wall wall,
            SpatialElement spatialElement, int zaltezaId, Document linkedDocument)
        {
            XYZ start = curve.GetEndPoint(0);
            foreach (DataRow row in instances.Rows)
            {
                if (row["HostId"] == DBNull.Value || (int)row["HostId"] != wall.Id.IntegerValue) continue;
                FamilyInstance instance = row["ElementObject"] as FamilyInstance;
                LocationPoint location = instance == null ? null : instance.Location as LocationPoint;
                if (location == null) continue;
                XYZ point = new XYZ(location.Point.X, location.Point.Y, start.Z);
                IntersectionResult projection = curve.Project(point);
                if (projection == null) continue;
                double width = row["Width"] == DBNull.Value ? 0 : (double)row["Width"];
                bool onSegment = projection.Distance <= wall.Width / 2 + Tolerance;
                bool inRoom = RoomUidMatches(row, spatialElement) || Touches(instance, spatialElement);
                DataRow hosted = hostedObjects.NewRow();
                hosted["zaltezaId"] = zaltezaId;
                hosted["HostId"] = wall.Id.IntegerValue;
                hosted["HostedId"] = instance.Id.IntegerValue;
                hosted["HostedElement"] = instance;
                hosted["Distance"] = start.DistanceTo(projection.XYZPoint);
                hosted["Width"] = width;
                hosted["Height"] = row["Height"];
                hosted["Qualified"] = onSegment && inRoom;
                hostedObjects.Rows.Add(hosted);
            }
        }

        /// <summary>
        /// Adds a NotHosted table: the doors, windows, generic models and walls without a host that
        /// stand in a room of the Walls table (a wall by one of its ends).
        /// </summary>
        public static void SetNotHostedHolesData(UIApplication uiApp, DataSet data)
        {
            DataTable notHosted = new DataTable("NotHosted");
            notHosted.Columns.Add("RoomId", typeof(int));
            notHosted.Columns.Add("FamilyInstanceElement", typeof(object));
            notHosted.Columns.Add("FamilyInstanceHostElement", typeof(object));
            if (data.Tables.Contains("NotHosted")) data.Tables.Remove("NotHosted");
            data.Tables.Add(notHosted);
            if (!data.Tables.Contains("Walls")) return;

            List<SpatialElement> rooms = data.Tables["Walls"].Rows.Cast<DataRow>()
                .Select(r => r["RoomElement"] as SpatialElement).Where(r => r != null)
                .GroupBy(r => r.Id.IntegerValue).Select(g => g.First()).ToList();
            Document document = uiApp.ActiveUIDocument.Document;
            BuiltInCategory[] categories = { BuiltInCategory.OST_Doors, BuiltInCategory.OST_Windows, BuiltInCategory.OST_GenericModel };
            List<Element> candidates = new FilteredElementCollector(document).WhereElementIsNotElementType()
                .Where(e => e is Wall || (e is FamilyInstance && e.Category != null && categories.Contains((BuiltInCategory)e.Category.Id.IntegerValue) && ((FamilyInstance)e).Host == null))
                .ToList();
            foreach (SpatialElement room in rooms)
            {
                foreach (Element element in candidates)
                {
                    if (element is Wall wall)
                    {
                        LocationCurve location = wall.Location as LocationCurve;
                        if (location == null) continue;
                        if (!Holds(room, location.Curve.GetEndPoint(0)) && !Holds(room, location.Curve.GetEndPoint(1))) continue;
                    }
                    else if (!Touches((FamilyInstance)element, room)) continue;
                    notHosted.Rows.Add(room.Id.IntegerValue, element, DBNull.Value);
                }
            }
        }

        /// <summary>Per boundary row the wall's gross area (length by wall height) and net area less its qualified openings.</summary>
        public static void SetWallData(UIApplication uiApp, DataTable walls, DataTable roomCurves)
        {
            DataTable hostedObjects = walls.DataSet == null || !walls.DataSet.Tables.Contains("HostedObjects") ? null : walls.DataSet.Tables["HostedObjects"];
            foreach (DataRow wall in walls.Rows)
            {
                if (wall["Length"] == DBNull.Value) continue;
                double height = wall["WallHeight"] != DBNull.Value ? (double)wall["WallHeight"]
                    : wall["RoomUnboundedHeight"] != DBNull.Value ? (double)wall["RoomUnboundedHeight"] : 0;
                double gross = (double)wall["Length"] * height;
                double openings = 0;
                if (hostedObjects != null && wall["zaltezaId"] != DBNull.Value)
                {
                    foreach (DataRow hosted in hostedObjects.Select("zaltezaId = " + (int)wall["zaltezaId"] + " AND Qualified = true"))
                        openings += (hosted["Width"] == DBNull.Value ? 0 : (double)hosted["Width"]) * (hosted["Height"] == DBNull.Value ? 0 : (double)hosted["Height"]);
                }
                wall["AreaBrutto"] = gross;
                wall["AreaNetto"] = Math.Max(0, gross - openings);
                foreach (DataRow curve in roomCurves.Select("zaltezaId = " + wall["zaltezaId"]))
                {
                    curve["AreaBrutto"] = gross;
                    curve["AreaNetto"] = wall["AreaNetto"];
                }
            }
        }

        private static void SetRoomUids(DataRow row, FamilyInstance instance)
        {
            if (instance.FromRoom != null) row["FromRoomUid"] = instance.FromRoom.UniqueId;
            if (instance.ToRoom != null) row["ToRoomUid"] = instance.ToRoom.UniqueId;
            if (instance.Room != null) row["RoomUid"] = instance.Room.UniqueId;
        }

        private static bool RoomUidMatches(DataRow row, SpatialElement spatialElement)
        {
            string uid = spatialElement.UniqueId;
            return new[] { "FromRoomUid", "ToRoomUid", "RoomUid" }.Any(c => row[c] != DBNull.Value && (string)row[c] == uid);
        }

        /// <summary>Whether the instance opens into the room or space (from or to side), or stands in it.</summary>
        private static bool Touches(FamilyInstance instance, SpatialElement spatialElement)
        {
            int id = spatialElement.Id.IntegerValue;
            if (spatialElement is Room)
                return new[] { instance.FromRoom, instance.ToRoom, instance.Room }.Any(r => r != null && r.Id.IntegerValue == id);
            return instance.Space != null && instance.Space.Id.IntegerValue == id;
        }

        private static bool Holds(SpatialElement spatialElement, XYZ point)
        {
            XYZ probe = new XYZ(point.X, point.Y, point.Z + 0.1);
            if (spatialElement is Room room) return room.IsPointInRoom(probe);
            return spatialElement is Space space && space.IsPointInSpace(probe);
        }
    }
}
