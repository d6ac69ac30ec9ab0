/*
 * Creates a reference plane from start to end with the global Z axis as cut vector and no view,
 * returning null when creation fails or throws.
 */
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    public static class ReferencePlaneUtilities
    {
        public static ReferencePlane CreateReferencePlane(Document doc, XYZ start, XYZ end)
        {
            try
            {
                ReferencePlane referencePlane = doc.Create.NewReferencePlane(start, end, XYZ.BasisZ, null);
                if (referencePlane != null)
                {
                    return referencePlane;
                }
            }
            catch
            {
            }
            return null;
        }

    }
}
