using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using TelveTor.ElementUtils.GeometryUtils;

namespace TelveTor.ElementUtils
{
    public static class DrawUtils
    {
        /// <summary>Draws the curve as an area boundary line in the area plan.</summary>
        public static ModelCurve DrawAreaBoundaryCurve(Document document, Curve curve, ViewPlan areaPlan)
        {
            SketchPlane sketchPlane = areaPlan.SketchPlane;
            if (sketchPlane == null)
            {
                double z = areaPlan.GenLevel != null ? areaPlan.GenLevel.Elevation : curve.GetEndPoint(0).Z;
                sketchPlane = SketchPlane.Create(document, Plane.CreateByNormalAndOrigin(XYZ.BasisZ, new XYZ(0, 0, z)));
            }
            return document.Create.NewAreaBoundaryLine(sketchPlane, curve, areaPlan);
        }
    }

    public static class AngleUtils
    {
        /// <summary>The slope (radians, 0 to π/2) of the element's location line against the horizontal plane; 0 without one.</summary>
        public static double GetAngleWithHorizontalPlain(Element element)
        {
            Curve curve = element.GetLocationCurveCurve();
            if (curve == null) return 0;
            XYZ direction = (curve.GetEndPoint(1) - curve.GetEndPoint(0));
            if (direction.IsZeroLength()) return 0;
            return Math.Asin(Math.Min(1, Math.Abs(direction.Normalize().Z)));
        }
    }

    public static class PlaneUtils
    {
        public static Plane NewPlane(Autodesk.Revit.Creation.Application application, XYZ normal, XYZ origin)
        {
            return Plane.CreateByNormalAndOrigin(normal, origin);
        }
    }

    public static class SolidUtilities
    {
        public static List<Solid> GetSolids(Element element)
        {
            List<Solid> solids = new List<Solid>();
            SolidExtensionUtils.GetSolids(element, ref solids, true);
            return solids;
        }
    }

    public static class BeamUtils
    {
        /// <summary>The unit direction of the beam's location line; null without one.</summary>
        public static XYZ GetBeamLocationLineVector(Element beam)
        {
            Curve curve = beam.GetLocationCurveCurve();
            return curve == null ? null : (curve.GetEndPoint(1) - curve.GetEndPoint(0)).Normalize();
        }

        /// <summary>
        /// Places a lintel (a beam of the type named typeName among symbols, else the first) over each
        /// door or window: along its wall, as wide as the opening, on top of its head. The beams stand
        /// on the level named levelName (else the opening's level) and bound rooms when roomBounding.
        /// </summary>
        public static List<FamilyInstance> Insert(Autodesk.Revit.UI.UIApplication application, HashSet<Element> openings, HashSet<FamilySymbol> symbols,
            string typeName, string levelName, bool roomBounding)
        {
            List<FamilyInstance> result = new List<FamilyInstance>();
            FamilySymbol symbol = symbols.FirstOrDefault(s => s.Name == typeName) ?? symbols.FirstOrDefault();
            if (symbol == null) return result;
            Document document = application.ActiveUIDocument.Document;
            if (!symbol.IsActive) symbol.Activate();
            Level namedLevel = new FilteredElementCollector(document).OfClass(typeof(Level)).Cast<Level>().FirstOrDefault(l => l.Name == levelName);
            foreach (FamilyInstance opening in openings.OfType<FamilyInstance>())
            {
                Wall wall = opening.Host as Wall;
                LocationPoint location = opening.Location as LocationPoint;
                Level level = namedLevel ?? LevelUtils.Level(opening);
                if (wall == null || location == null || level == null) continue;
                double width = GetOpeningSize(opening, BuiltInParameter.GENERIC_WIDTH);
                double head = ParameterUtils.GetParameterValueAsDoubleNotNullable(opening, BuiltInParameter.INSTANCE_HEAD_HEIGHT_PARAM);
                Curve wallCurve = wall.GetLocationCurveCurve();
                if (width <= 0 || wallCurve == null) continue;
                XYZ along = (wallCurve.GetEndPoint(1) - wallCurve.GetEndPoint(0)).Normalize();
                XYZ center = new XYZ(location.Point.X, location.Point.Y, level.Elevation + head);
                Line line = Line.CreateBound(center - along * (width / 2), center + along * (width / 2));
                FamilyInstance beam = document.Create.NewFamilyInstance(line, symbol, level, StructuralType.Beam);
                ParameterUtils.SetParameterValue(beam, BuiltInParameter.WALL_ATTR_ROOM_BOUNDING, roomBounding ? 1 : 0);
                result.Add(beam);
            }
            return result;
        }

        private static double GetOpeningSize(FamilyInstance opening, params BuiltInParameter[] ids)
        {
            foreach (BuiltInParameter id in ids)
            {
                double value = ParameterUtils.GetParameterValueAsDoubleNotNullable(opening, id);
                if (value <= 0 && opening.Symbol != null) value = ParameterUtils.GetParameterValueAsDoubleNotNullable(opening.Symbol, id);
                if (value > 0) return value;
            }
            return 0;
        }
    }

    public static class RebarUtils
    {
        public static Element GetHost(Rebar rebar)
        {
            return rebar.Document.GetElement(rebar.GetHostId());
        }
    }

    public static class PartTypeUtils
    {
        public static PartType GetPartType(FamilySymbol symbol)
        {
            Parameter parameter = symbol.Family.get_Parameter(BuiltInParameter.FAMILY_CONTENT_PART_TYPE);
            return parameter == null ? PartType.Undefined : (PartType)parameter.AsInteger();
        }
    }

    public static class FittingUtils
    {
        /// <summary>Joins the two connectors with a union fitting.</summary>
        public static FamilyInstance NewUnionFitting(Document document, Connector connector1, Connector connector2, XYZ direction)
        {
            return document.Create.NewUnionFitting(connector1, connector2);
        }
    }

    public static class ScheduleUtils
    {
        /// <summary>The category a schedule of the categories is made for: theirs when there is one, else none (a multi-category schedule).</summary>
        public static ElementId GetCategoryIdForSchedule(IEnumerable<Category> categories)
        {
            List<Category> list = categories == null ? new List<Category>() : categories.Where(c => c != null).ToList();
            return list.Count == 1 ? list[0].Id : ElementId.InvalidElementId;
        }
    }
}
