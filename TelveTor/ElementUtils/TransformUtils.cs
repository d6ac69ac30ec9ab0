using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    public static class TransformUtils
    {
        /// <summary>The instance's transform (from its family's coordinates to the model's); identity for other elements.</summary>
        public static Transform GetInstanceTransform(Element element)
        {
            Instance instance = element as Instance;
            return instance == null ? Transform.Identity : instance.GetTransform();
        }

        public static XYZ GetInstanceTransformOrigin(Element element)
        {
            return GetInstanceTransform(element).Origin;
        }

        /// <summary>The point turned by angle (radians) about the axis through center.</summary>
        public static XYZ GetPointRotated(XYZ point, XYZ center, XYZ axis, double angle)
        {
            return Transform.CreateRotationAtPoint(axis.Normalize(), angle, center).OfPoint(point);
        }
    }
}
