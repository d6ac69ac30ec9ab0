using Autodesk.Revit.DB;

namespace Tallenex.Products
{
    public static class ParameterExtentions
    {
        /// <summary>The element's own parameter of that name, else its type's; tells which one it found.</summary>
        public static Parameter GetParameter_InstanceOrType(this Element element, string parameterName, out bool isInstanceParameter)
        {
            var parameter = element.get_Parameter(parameterName);
            isInstanceParameter = parameter != null;
            if (parameter != null)
                return parameter;
            var type = element.Document.GetElement(element.GetTypeId());
            return type?.get_Parameter(parameterName);
        }
    }
}
