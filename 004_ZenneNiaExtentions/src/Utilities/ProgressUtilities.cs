using System.Windows.Forms;
using Tallenex.Gui.Forms;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// The add-in's use of the library's progress window (Tallenex.Gui.Forms.Progress).
    /// </summary>
    public static class ProgressUtilities
    {
        public static void Show(string text, bool topMost = true)
        {
            Progress.Show(text, topMost);
            Progress.ProgressMargue();
        }

        public static void ShowByCode(string messageCode)
        {
            Show(Localization.GetString(messageCode));
        }

        /// <summary>
        /// showCancelButton lets the user stop the task; the task asks WasTerminatedByUser.
        /// </summary>
        public static void ShowProgress(string text, bool topMost, bool showCancelButton)
        {
            Show(text, topMost);
            if (showCancelButton)
                Progress.ShowCancelButton();
        }

        public static void ShowProgressByMlCode(string messageCode, bool topMost, bool showCancelButton)
        {
            ShowProgress(Localization.GetString(messageCode), topMost, showCancelButton);
        }

        public static void SetStatus(string text)
        {
            Progress.SetComment(text);
        }

        /// <summary>
        /// Back to a running bar without steps; clearComment removes the step text of a counted run.
        /// </summary>
        public static void SetProgressMargue(bool marquee, bool clearComment)
        {
            if (marquee)
                Progress.ProgressMargue();
            if (clearComment)
                Progress.SetComment("");
        }

        public static bool WasTerminatedByUser()
        {
            return Progress.WasTerminatedByUser;
        }

        /// <summary>
        /// doEvents lets the windows under the progress window repaint before the caller goes on.
        /// </summary>
        public static void Hide(bool doEvents = false)
        {
            Progress.Hide();
            if (doEvents)
                Application.DoEvents();
        }
    }
}
