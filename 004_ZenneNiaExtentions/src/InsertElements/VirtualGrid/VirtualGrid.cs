using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using TelveTor.Geometry;
using ZenneNia.Extentions.BID.WallJoins.Enums;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// A grid of placement points for fixtures of one family type. In a room or space (the
    /// default) it is a level rectangle at the fixtures' elevation: X runs along a chosen wall, Y
    /// across it, and the rectangle covers the space's outline. On a wall (WallBased) it is a
    /// rectangle on the wall's face towards the space: X along the wall from the chosen end, Y up.
    /// The points are the centres of equal cells of the rectangle, less the distance kept from
    /// the walls; their number follows from the wanted spacing, or the spacing from the wanted
    /// number (Use_Predefined_Number). Cells whose centre lies outside the space stay empty.
    /// </summary>
    public class VirtualGrid
    {
        public SpatialElement _spatialElement;
        public XYZ origin;
        public WallEndType wallEnd = WallEndType.Invalid;

        private readonly Document _document;
        private XYZ _xVec = XYZ.BasisX;
        private XYZ _yVec = XYZ.BasisY;

        public Wall Wall { get; set; }
        public bool WallBased { get; set; }
        public VirtualGridInfo GridInfo { get; set; }

        public double Length { get; set; }
        public double Width { get; set; }
        public double Min_Distance_From_Wall { get; set; }
        public double Default_X { get; set; }
        public double Default_Y { get; set; }
        public double Distance_X { get; set; }
        public double Distance_Y { get; set; }
        public double Distances_Round_To { get; set; }
        public int Number_X { get; set; }
        public int Number_Y { get; set; }
        public bool Use_Predefined_Number { get; set; }
        public bool Calculate_Array_Distance { get; set; }
        public double Spacing { get; set; }
        public double Throw { get; set; }
        public bool Reverse_X { get; set; }
        public bool Reverse_Y { get; set; }
        public int MaximumCountX { get; set; }
        public int MaximumCountY { get; set; }
        public int X_Number_True { get; set; }
        public int Y_Number_True { get; set; }
        /// <summary>The fixtures' height above the space's level (for a wall grid, their offset from the wall face).</summary>
        public double Diffuser_Elevation { get; set; }
        public double Calculation_Elevation { get; set; }
        public double Air_Speed_in_Space { get; set; }

        public VirtualGrid(Document doc, SpatialElement spatialElement, Wall wall, FamilySymbol familySymbol)
        {
            _document = doc;
            _spatialElement = spatialElement;
            Wall = wall;
            MaximumCountX = MaximumCountY = GlobalParametersVG.VirtualGridMaxXYCount;
        }

        /// <summary>Takes the grid's settings (and its place) from info.</summary>
        public void SetInfo(VirtualGridInfo info)
        {
            GridInfo = info;
            if (info.origin != null)
                origin = info.Origin;
            if (info.xVec != null)
                _xVec = info.XVec;
            if (info.yVec != null)
                _yVec = info.YVec;
            WallBased = info.WallBased;
            wallEnd = info.WallEnd;
            Length = info.Length;
            Width = info.Width;
            Min_Distance_From_Wall = info.Min_Distance_From_Wall;
            Default_X = info.Default_X;
            Default_Y = info.Default_Y;
            Distance_X = info.Distance_X;
            Distance_Y = info.Distance_Y;
            Distances_Round_To = info.Distances_Round_To;
            Number_X = info.Number_X;
            Number_Y = info.Number_Y;
            Use_Predefined_Number = info.Use_Predefined_Number;
            Calculate_Array_Distance = info.Calculate_Array_Distance;
            Spacing = info.Spacing;
            Throw = info.Throw;
            Reverse_X = info.Reverse_X;
            Reverse_Y = info.Reverse_Y;
            MaximumCountX = info.MaximumCountX;
            MaximumCountY = info.MaximumCountY;
            X_Number_True = info.X_Number_True;
            Y_Number_True = info.Y_Number_True;
            Diffuser_Elevation = info.Diffuser_Elevation;
            Calculation_Elevation = info.Calculation_Elevation;
            Air_Speed_in_Space = info.Air_Speed_in_Space;
        }

        /// <summary>
        /// Fits info's rectangle to the space: X along the grid's wall, Y across it, the origin at
        /// the outline's corner of least X and Y, at the fixtures' height above the space's level.
        /// </summary>
        public void CalculateBoundingRectangle(Document doc, VirtualGridInfo info)
        {
            Curve wallLine = Wall == null ? null : LocationUtils.GetLocationCurveCurve(Wall);
            XYZ x = wallLine == null ? XYZ.BasisX : VectorUtils.GetVectorOfCurveByXY(wallLine);
            XYZ y = XYZ.BasisZ.CrossProduct(x).Normalize();
            List<XYZ> points = GetOutlinePoints();
            if (points.Count == 0)
                return;
            double minX = points.Min(p => p.DotProduct(x)), maxX = points.Max(p => p.DotProduct(x));
            double minY = points.Min(p => p.DotProduct(y)), maxY = points.Max(p => p.DotProduct(y));
            info.XVec = x;
            info.YVec = y;
            info.Length = maxX - minX;
            info.Width = maxY - minY;
            info.Origin = x * minX + y * minY + XYZ.BasisZ * (LevelElevation() + info.Diffuser_Elevation);
            SetInfo(info);
        }

        /// <summary>
        /// Fits info's rectangle to the wall's face towards the space: X along the wall from the
        /// grid's wall end, Y up, the origin at that end at the space's level.
        /// </summary>
        public void CalculateBoundingRectangleWall(Document doc, VirtualGridInfo info)
        {
            Curve wallLine = Wall == null ? null : LocationUtils.GetLocationCurveCurve(Wall);
            if (wallLine == null)
                return;
            XYZ start = wallLine.GetEndPoint(wallEnd == WallEndType.End ? 1 : 0);
            XYZ end = wallLine.GetEndPoint(wallEnd == WallEndType.End ? 0 : 1);
            XYZ x = new XYZ(end.X - start.X, end.Y - start.Y, 0).Normalize();
            XYZ toSpace = GetVectorFromWallToSpatialElement();
            double height = SpatialElementUtils.GetUnboundedHeight(_spatialElement);
            info.XVec = x;
            info.YVec = XYZ.BasisZ;
            info.Length = wallLine.Length;
            info.Width = height > 0 ? height : Wall.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble();
            info.Origin = new XYZ(start.X, start.Y, LevelElevation()) + toSpace * (Wall.Width / 2);
            SetInfo(info);
        }

        /// <summary>Across the grid's wall, pointing into the space.</summary>
        public XYZ GetVectorFromWallToSpatialElement()
        {
            Curve wallLine = LocationUtils.GetLocationCurveCurve(Wall);
            XYZ middle = CurveUtils.GetMiddlePointOfCurve(wallLine);
            XYZ across = XYZ.BasisZ.CrossProduct(VectorUtils.GetVectorOfCurveByXY(wallLine));
            return SpatialElementUtils.GetVector2SpaceElement(_spatialElement, middle + across * (Wall.Width / 2), across);
        }

        /// <summary>Takes the fixtures' height (above the space's level, or off the wall face) from a fixture's location.</summary>
        public void RecalculateDiffuserElevation(XYZ point)
        {
            if (point == null)
                return;
            if (WallBased && Wall != null && origin != null)
                Diffuser_Elevation = (point - origin).DotProduct(GetVectorFromWallToSpatialElement());
            else
                Diffuser_Elevation = point.Z - LevelElevation();
        }

        /// <summary>The space's level, or the level at or below the point.</summary>
        public Level GetLevelFromSpace(XYZ point)
        {
            Level level = _spatialElement == null ? null : LevelUtils.GetLevel(_spatialElement);
            if (level == null && point != null)
                level = LevelUtils.GetLevelByElevation(point.Z, true, _document, true);
            return level;
        }

        /// <summary>
        /// The grid's points by cell ([x, y], 0-based here, 1-based as the members' indices); a
        /// cell whose point lies outside the space is null when onlyInSpace. Sets the true counts,
        /// and the spacing (wanted number) or the number (wanted spacing) that follows.
        /// </summary>
        public XYZ[,] CalculateCoordinates(bool onlyInSpace)
        {
            if (origin == null)
                return null;
            double wantedX = Calculate_Array_Distance && Spacing > 0 ? Spacing : Distance_X;
            double wantedY = Calculate_Array_Distance && Spacing > 0 ? Spacing : Distance_Y;
            double dx, dy;
            int nx = CellCount(Length, Number_X, wantedX, MaximumCountX, out dx);
            int ny = CellCount(Width, Number_Y, wantedY, MaximumCountY, out dy);
            X_Number_True = nx;
            Y_Number_True = ny;
            if (Use_Predefined_Number)
            {
                Distance_X = dx;
                Distance_Y = dy;
            }
            else
            {
                Number_X = nx;
                Number_Y = ny;
            }

            XYZ up = XYZ.BasisZ;
            XYZ basePoint = WallBased
                ? origin + GetVectorFromWallToSpatialElement() * Diffuser_Elevation
                : new XYZ(origin.X, origin.Y, LevelElevation() + Diffuser_Elevation);
            var coords = new XYZ[nx, ny];
            for (int i = 0; i < nx; i++)
            {
                for (int j = 0; j < ny; j++)
                {
                    double along = Position(Length, nx, dx, Reverse_X ? nx - 1 - i : i) + Default_X;
                    double across = Position(Width, ny, dy, Reverse_Y ? ny - 1 - j : j) + Default_Y;
                    XYZ point = basePoint + _xVec * along + (WallBased ? up : _yVec) * across;
                    if (onlyInSpace && !WallBased && _spatialElement != null && !SpatialElementUtils.IsPointInSpatialElement(_spatialElement, point, true))
                        point = null;
                    coords[i, j] = point;
                }
            }
            return coords;
        }

        /// <summary>
        /// The number of cells over a side and their spacing: the wanted number (kept to 1 ..
        /// maximum), or as many as keep the spacing at most the wanted one, the spacing rounded to
        /// Distances_Round_To; none where the side leaves no room within the distance from the walls.
        /// </summary>
        private int CellCount(double side, int number, double wanted, int maximum, out double spacing)
        {
            double usable = Math.Max(0, side - 2 * Min_Distance_From_Wall);
            spacing = 0;
            if (usable <= 0)
                return 0;
            int count = Use_Predefined_Number || wanted <= 0 ? number : (int)Math.Ceiling(usable / wanted - 1e-9);
            count = Math.Max(1, Math.Min(count, Math.Max(1, maximum)));
            spacing = usable / count;
            if (Distances_Round_To > 0)
                spacing = Math.Round(spacing / Distances_Round_To) * Distances_Round_To;
            return count;
        }

        /// <summary>The centre of cell index along a side, the cells centred on the side.</summary>
        private static double Position(double side, int count, double spacing, int index)
        {
            return side / 2 + (index - (count - 1) / 2.0) * spacing;
        }

        private double LevelElevation()
        {
            Level level = GetLevelFromSpace(origin);
            return level == null ? 0 : level.Elevation;
        }

        private List<XYZ> GetOutlinePoints()
        {
            var points = new List<XYZ>();
            if (_spatialElement == null)
                return points;
            foreach (Curve curve in SpatialElementUtils.GetBoundaryCurveList(_spatialElement, new SpatialElementBoundaryOptions()))
                points.AddRange(curve.Tessellate());
            return points;
        }
    }
}
