using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls.SortMark
{
    /// <summary>
    /// A library for getting the most used predefined parameters.
    /// </summary>
    public static class SortMarkGlobalParameters
    {
        // parameters
        public static string SortMarkSharedParameterGroup = "SortMark";
    }
}
