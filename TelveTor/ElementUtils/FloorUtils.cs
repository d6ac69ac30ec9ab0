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

        /// <summary>The planar faces of a floor, ceiling or roof that face up (Top) or down (Bottom).</summary>
        public static List<PlanarFace> GetPlanarFaces(HostObject host, LayerType side)
        {
            double sign = side == LayerType.Top ? 1 : -1;
            return FaceUtils.GetFacesAll(host).OfType<PlanarFace>().Where(f => f.FaceNormal.Z * sign > 1e-6).ToList();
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

        /// <summary>The thickness of the floor's type (the sum of its layers).</summary>
        public static double GetFloorThickness(Floor floor)
        {
            return CompoundStructureLayerUtils.GetThicknessFromLayers(floor);
        }
    }
}
