using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.Controls.SwingDirection
{
    /// <summary>
    /// Writes into a text parameter of family instances whether each is mirrored (exactly one of its
    /// hand and facing flipped): flippedText or notFlippedText; with writeFlipState false the swing
    /// side instead (a mirrored door swings right, an unmirrored one left).
    /// </summary>
    public static class SwingDirection
    {
        /// <summary>
        /// Null elements take every family instance of the category in the document (and are given
        /// back). With calculateOrientation the compass point the instance faces follows the text.
        /// True when a value was written.
        /// </summary>
        public static bool Write(Document document, Category category, string parameterName, ref List<Element> elements, string notFlippedText, string flippedText,
            bool writeFlipState, string caption, bool onlyChanged, bool calculateOrientation)
        {
            if (elements == null)
            {
                elements = new FilteredElementCollector(document).OfCategoryId(category.Id).WhereElementIsNotElementType().ToElements()
                    .OfType<FamilyInstance>().Cast<Element>().ToList();
            }
            if (caption != null)
                Utilities.ProgressUtilities.Show(caption);
            bool written = false;
            foreach (FamilyInstance instance in elements.OfType<FamilyInstance>())
            {
                Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(instance, parameterName);
                if (parameter == null || parameter.IsReadOnly || parameter.StorageType != StorageType.String)
                    continue;
                bool mirrored = instance.HandFlipped != instance.FacingFlipped;
                string value = writeFlipState
                    ? (mirrored ? flippedText : notFlippedText)
                    : (mirrored ? Localization.GetString("globalCaptionSwingRight", "Right") : Localization.GetString("globalCaptionSwingLeft", "Left"));
                if (calculateOrientation)
                    value += " " + Modify2MenuCommands.OrientationServices.GetOrientation(instance);
                if (onlyChanged && parameter.AsString() == value)
                    continue;
                written |= parameter.Set(value);
            }
            if (caption != null)
                Utilities.ProgressUtilities.Hide();
            return written;
        }
    }
}
