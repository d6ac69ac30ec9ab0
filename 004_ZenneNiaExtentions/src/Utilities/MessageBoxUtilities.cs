using System.Windows.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Common;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// Message boxes under the add-in's name. Those that take a message code show its localized text.
    /// </summary>
    public static class MessageBoxUtilities
    {
        /// <summary>
        /// hideProgress closes the progress window first, so it does not cover the box; topMost shows the
        /// box above every other window.
        /// </summary>
        public static void ShowMessage1(string text, MessageBoxIcon icon = MessageBoxIcon.Warning, bool hideProgress = true, bool topMost = false)
        {
            if (hideProgress)
                ProgressUtilities.Hide();
            MessageBox.Show(text, ConfigAppDomain.GetComponentDisplayName(), MessageBoxButtons.OK, icon,
                MessageBoxDefaultButton.Button1, topMost ? MessageBoxOptions.DefaultDesktopOnly : 0);
        }

        public static void ShowMessage(string messageCode, MessageBoxIcon icon)
        {
            ShowText(Localization.GetString(messageCode), icon);
        }

        public static void ShowText(string text, MessageBoxIcon icon)
        {
            ShowMessage1(text, icon, true, false);
        }

        public static void ShowTextError(string text)
        {
            ShowText(text, MessageBoxIcon.Error);
        }

        public static DialogResult ShowTextYesNoCancel(string text)
        {
            return Ask(text, MessageBoxButtons.YesNoCancel);
        }

        public static DialogResult ShowTextYesNoVB(string text)
        {
            return Ask(text, MessageBoxButtons.YesNo);
        }

        private static DialogResult Ask(string text, MessageBoxButtons buttons)
        {
            ProgressUtilities.Hide();
            return MessageBox.Show(text, ConfigAppDomain.GetComponentDisplayName(), buttons, MessageBoxIcon.Question);
        }
    }
}
