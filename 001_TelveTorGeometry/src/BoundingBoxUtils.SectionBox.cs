using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static partial class BoundingBoxUtils
    {
        /// <summary>
        /// The view's section box; its Enabled tells whether the box is active.
        /// </summary>
        public static BoundingBoxXYZ GetSectionBox(View3D view3D)
        {
            BoundingBoxXYZ box = view3D.GetSectionBox();
            if (box != null)
                box.Enabled = view3D.IsSectionBoxActive;
            return box;
        }

        /// <summary>
        /// Sets the view's section box, active when the box is Enabled.
        /// </summary>
        public static void SetSectionBox(View3D view3D, BoundingBoxXYZ box)
        {
            view3D.SetSectionBox(box);
            view3D.IsSectionBoxActive = box.Enabled;
        }
    }
}
