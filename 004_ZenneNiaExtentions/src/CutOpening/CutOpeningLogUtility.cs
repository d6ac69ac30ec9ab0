using System.Text.RegularExpressions;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Openings;

namespace ZenneNia.Extentions.CutOpening
{
    /// <summary>
    /// The report of the elements the openings run leaves out, and its messages.
    /// </summary>
    public static class CutOpeningLogUtility
    {
        /// <summary>
        /// Writes the element and why it is left out into the report, unless it is not left out.
        /// The reason's text is the entry "messageExcludeReason" + member name, else the member name in
        /// words.
        /// </summary>
        public static void WriteLineIfNeeded(GlobalParametersOpenings.ExcludeReason excludeReason, Element element)
        {
            if (excludeReason == GlobalParametersOpenings.ExcludeReason.NotExcluded || element == null)
                return;
            string name = excludeReason.ToString();
            string reason = Localization.GetString("messageExcludeReason" + name, Regex.Replace(name, "(?<=[a-z])(?=[A-Z])", " "));
            string category = element.Category != null ? element.Category.Name : "";
            Logger.WriteLine(string.Format("{0} {1}: {2}", category, element.Id.IntegerValue, reason), element);
        }

        /// <summary>
        /// Shows the report under message (selecting a row shows its element) and empties it.
        /// </summary>
        public static void ShowLogger(IWin32Window owner, string message, string caption)
        {
            if (Logger.HasEntries())
                Logger.Show(string.IsNullOrEmpty(message) ? caption : message, null, null, Logger.LoggerDataGrid_SelectionChanged);
            Logger.Dispose();
        }

        /// <summary>
        /// Tells how many crossings the interference report gave and whether some had hosts that are
        /// not supported; true when the user goes on.
        /// </summary>
        public static bool ShowLoggerFromReadHTML(IWin32Window owner, int count, bool notSupportedHostElements, string caption)
        {
            string message = string.Format(Localization.GetString("messageCutOpeningCrossingsRead", "{0} crossings were read from the report."), count);
            if (notSupportedHostElements)
                message += "\n" + Localization.GetString("messageCutOpeningNotSupportedHosts", "Crossings with hosts that are not supported were left out.");
            message += "\n" + Localization.GetString("messageCutOpeningContinue", "Continue?");
            return MessageBox.Show(owner, message, caption, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) == DialogResult.OK;
        }
    }
}
