using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class FloorUtils
    {
        public enum LayerType
        {
            Top,
            Bottom
        }

        /// <summary>The planar faces on the top or bottom side of a floor, ceiling or roof.</summary>
        public static List<PlanarFace> GetPlanarFaces(HostObject host, LayerType side)
        {
            IList<Reference> references = side == LayerType.Top ? HostObjectUtils.GetTopFaces(host) : HostObjectUtils.GetBottomFaces(host);
            return references.Select(r => host.GetGeometryObjectFromReference(r) as PlanarFace).Where(f => f != null).ToList();
        }

        /// <summary>The horizontal direction of the longest straight edge of the floor's top face.</summary>
        public static XYZ GetFloorStartToEndDirection(Floor floor)
        {
            Line longest = null;
            foreach (PlanarFace face in GetPlanarFaces(floor, LayerType.Top))
                foreach (EdgeArray loop in face.EdgeLoops)
                    foreach (Edge edge in loop)
                    {
                        Line line = edge.AsCurve() as Line;
                        if (line != null && (longest == null || line.Length > longest.Length)) longest = line;
                    }
            if (longest == null) return XYZ.BasisX;
            XYZ direction = new XYZ(longest.Direction.X, longest.Direction.Y, 0);
            return direction.IsZeroLength() ? XYZ.BasisX : direction.Normalize();
        }

        public static double GetFloorThickness(Floor floor)
        {
            Parameter parameter = floor.get_Parameter(BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM);
            if (parameter != null && parameter.AsDouble() > 0) return parameter.AsDouble();
            return CompoundStructureLayerUtils.GetThicknessFromLayers(floor);
        }
    }
}
