/*
 * Converts a family to face-host-based through the Revit FamilyUtils API, and does nothing when
 * that API reports the family cannot be converted.
 */
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.WallBasedToFaceBased
{
    public class WallBasedToFaceBased
    {
        public static void ConvertToFaceBased(Document document, Family family)
        {
            ElementId id = family.Id;
            if (FamilyUtils.FamilyCanConvertToFaceHostBased(document, id))
            {
                FamilyUtils.ConvertFamilyToFaceHostBased(document, id);
            }
        }
    }
}
