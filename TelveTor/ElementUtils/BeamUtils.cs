using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;

namespace TelveTor.ElementUtils
{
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
            Level namedLevel = new FilteredElementCollector(document).OfClass(typeof(Level)).Cast<Level>().FirstOrDefault(l => l.Name == levelName);
            foreach (FamilyInstance opening in openings.OfType<FamilyInstance>())
            {
                Wall wall = opening.Host as Wall;
                LocationPoint location = opening.Location as LocationPoint;
                Level level = namedLevel ?? LevelUtils.Level(opening);
                if (wall == null || location == null || level == null) continue;
                double width = GetOpeningSize(opening, BuiltInParameter.GENERIC_WIDTH);
                double head = ParameterUtils.GetParameterValueAsDoubleNotNullable(opening, BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM)
                    + GetOpeningSize(opening, BuiltInParameter.GENERIC_HEIGHT);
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
}
