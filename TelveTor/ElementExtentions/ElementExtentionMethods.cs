using Autodesk.Revit.DB;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>Extension methods on Revit elements.</summary>
    public static class ElementExtentionMethods
    {
        /// <summary>
        /// The parameter by name; the accessor name C# uses for Element.Parameter(name), given to
        /// Visual Basic, which cannot call accessors by name.
        /// </summary>
        public static Parameter get_Parameter(this Element element, string name)
        {
            return element.get_Parameter(name);
        }

        public static Parameter get_Parameter(this Element element, BuiltInParameter parameterId)
        {
            return element.get_Parameter(parameterId);
        }

        /// <summary>The instance parameter, else the type's; isInstanceParameter tells which one was found.</summary>
        public static Parameter GetParameter_InstanceOrType(this Element element, string name, out bool isInstanceParameter)
        {
            bool isTypeParameter = false;
            Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(element, name, ref isTypeParameter);
            isInstanceParameter = parameter != null && !isTypeParameter;
            return parameter;
        }

        public static SpatialElement GetSpatialElement(this FamilyInstance instance, bool roomFirst = false)
        {
            return ElementInfoCS.GetSpatialElement(instance, roomFirst);
        }

        /// <summary>The point of a point-located element, else null.</summary>
        public static XYZ GetLocationPointPoint(this Element element)
        {
            LocationPoint location = element == null ? null : element.Location as LocationPoint;
            return location == null ? null : location.Point;
        }

        public static Element GetHostElement(this Element element)
        {
            return ElementInfoCS.GetHostElement(element);
        }

        /// <summary>True when the element or its type gives a positive width and height in the built-in size parameters (doors, windows).</summary>
        public static bool HasValidBuiltinWidthAndHeigthParameters(this Element element)
        {
            return ParameterUtils.GetParameterValueAsDoubleNotNullable(ParameterUtils.GetParameter_InstanceOrType(element, BuiltInParameter.GENERIC_WIDTH)) > 0
                && ParameterUtils.GetParameterValueAsDoubleNotNullable(ParameterUtils.GetParameter_InstanceOrType(element, BuiltInParameter.GENERIC_HEIGHT)) > 0;
        }

        /// <summary>What identifies the element's kind: its type's unique id, or its own for an element without a type.</summary>
        public static string GetElementUniqueSpecificId(this Element element)
        {
            Element type = ElementInfoUtils.GetObjectTypeAsElement(element);
            return type != null ? type.UniqueId : element.UniqueId;
        }
    }
}
