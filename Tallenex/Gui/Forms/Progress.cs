using System.Drawing;
using System.Windows.Forms;

namespace Tallenex.Gui.Forms
{
    /// <summary>
    /// The one progress window of the library: shown while a long task runs, with a caption, a bar
    /// (marquee or counted steps), a comment line and an optional Cancel button.
    /// </summary>
    public static class Progress
    {
        private static ProgressWindow window;

        public static bool IsShown => window != null && window.Visible;

        /// <summary>True once the user pressed Cancel (see ShowCancelButton) since the window was shown.</summary>
        public static bool WasTerminatedByUser
        {
            get
            {
                Application.DoEvents();
                return window != null && window.terminatedByUser;
            }
        }

        public static void Show(string caption, bool topMost)
        {
            if (window == null || window.IsDisposed)
                window = new ProgressWindow();
            window.Text = caption;
            window.labelCaption.Text = caption;
            window.labelComment.Text = "";
            window.terminatedByUser = false;
            window.buttonCancel.Visible = false;
            window.TopMost = topMost;
            if (!window.Visible)
                window.Show();
            Application.DoEvents();
        }

        public static void Hide()
        {
            if (window == null)
                return;
            window.Close();
            window.Dispose();
            window = null;
        }

        public static void ProgressMargue()
        {
            if (window == null)
                return;
            window.progressBar.Style = ProgressBarStyle.Marquee;
            Application.DoEvents();
        }

        public static void ProgressInit(int count)
        {
            if (window == null)
                return;
            window.progressBar.Style = ProgressBarStyle.Continuous;
            window.progressBar.Minimum = 0;
            window.progressBar.Maximum = count > 0 ? count : 1;
            window.progressBar.Value = 0;
            Application.DoEvents();
        }

        public static void ProgressNext()
        {
            if (window == null)
                return;
            if (window.progressBar.Value < window.progressBar.Maximum)
                window.progressBar.Value++;
            Application.DoEvents();
        }

        public static void SetComment(string comment)
        {
            if (window == null)
                return;
            window.labelComment.Text = comment;
            Application.DoEvents();
        }

        public static void ShowCancelButton()
        {
            if (window == null)
                return;
            window.buttonCancel.Visible = true;
            Application.DoEvents();
        }
    }

    internal class ProgressWindow : Form
    {
        internal readonly Label labelCaption = new Label { Dock = DockStyle.Top, AutoSize = false, Height = 24, TextAlign = ContentAlignment.MiddleLeft };
        internal readonly ProgressBar progressBar = new ProgressBar { Dock = DockStyle.Top, Height = 20 };
        internal readonly Label labelComment = new Label { Dock = DockStyle.Top, AutoSize = false, Height = 22, TextAlign = ContentAlignment.MiddleLeft };
        internal readonly Button buttonCancel = new Button { Text = "Cancel", Visible = false, Anchor = AnchorStyles.Right };
        internal bool terminatedByUser;

        internal ProgressWindow()
        {
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ControlBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(380, 100);
            Padding = new Padding(8);
            buttonCancel.Click += (s, e) => terminatedByUser = true;
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            buttons.Controls.Add(buttonCancel);
            Controls.Add(buttons);
            Controls.Add(labelComment);
            Controls.Add(progressBar);
            Controls.Add(labelCaption);
        }
    }
}
