using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Licence
{
    /// <summary>
    /// Codes of licensed features. A feature's code comes with the licence that enables it; the
    /// licence agent of this build grants none, so no feature has a code: INVALID, which no
    /// family or element carries.
    /// </summary>
    public static class ParameterEnabled
    {
        public static class VirtualGrid
        {
            /// <summary>The code that marks the virtual grid's planning-origin family as the licensed one.</summary>
            public static int VirtualGridCategoryCode()
            {
                return (int)BuiltInParameter.INVALID;
            }
        }
    }
}
