using System.Drawing;
using System.Text.RegularExpressions;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// How a change found on an opening is shown in the openings tree.
    /// </summary>
    public static class ElementChangeTypeUtils
    {
        /// <summary>
        /// The localized name (entry "globalCaptionElementChangeType" + member name); without an entry
        /// the member name in words, e.g. "Change Position".
        /// </summary>
        public static string GetName(ElementChangeType changeType)
        {
            string name = changeType.ToString();
            return Localization.GetString("globalCaptionElementChangeType" + name, Regex.Replace(name, "(?<=[a-z])(?=[A-Z])", " "));
        }

        /// <summary>
        /// Black when nothing changed, green for a new opening, red when the opening or what it is cut
        /// for is gone or invalid, blue for any other change.
        /// </summary>
        public static Color GetColor(ElementChangeType changeType)
        {
            switch (changeType)
            {
                case ElementChangeType.None:
                    return Color.Black;
                case ElementChangeType.Add:
                    return Color.Green;
                case ElementChangeType.INVALID:
                case ElementChangeType.Delete:
                case ElementChangeType.Deleted:
                case ElementChangeType.NotFound:
                case ElementChangeType.InvalidChangeType:
                case ElementChangeType.NotFoundStructuralHost:
                case ElementChangeType.NotFoundInReadFile:
                case ElementChangeType.DeletedLinkedWindow:
                case ElementChangeType.DeletedLinkedFileInstance:
                    return Color.Red;
                default:
                    return Color.Blue;
            }
        }
    }
}
