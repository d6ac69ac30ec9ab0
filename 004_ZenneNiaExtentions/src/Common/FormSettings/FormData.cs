/*
 * Captures a form's position, size, splitter distance and provider-specific settings, and later
 * reapplies them to a form of the same kind. The Form constructor reads the values, and SetData
 * writes them back after fitting the window onto the primary screen. Both use GetSplitter to find
 * the same SplitContainer. A parameterless constructor and public fields let the class be stored
 * through XML serialization.
 */
using System;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Forms;
using System.Drawing;
using TelveTor.DebugUtilities;

namespace ZenneNia.Extentions.Common.FormSettings
{
    public class FormData
    {
        #region Constructor

        public FormData() { }

        public FormData(Form form)
        {
            // A maximized or minimized form stores RestoreBounds, so the saved rectangle is its
            // normal-state size and position rather than the full screen.
            Rectangle bounds = form.WindowState == FormWindowState.Normal ? form.Bounds : form.RestoreBounds;
            X = bounds.X;
            Y = bounds.Y;
            Height = bounds.Height;
            Width = bounds.Width;

            SplitContainer sc = GetSplitter(form);
            if (sc != null)
            {
                SplitterDistance = sc.SplitterDistance;
            }
            // Only forms implementing ISettingsProvider contribute extra settings; otherwise
            // FormSpecificSettings stays null.
            ISettingsProvider settingsProvider = form as ISettingsProvider;
            if (settingsProvider != null)
                FormSpecificSettings = settingsProvider.Settings;
        }

        #endregion

        #region Public properties

        /// <summary>
        /// Kept as public fields so XmlSerializer writes and reads them.
        /// </summary>
        public int X;
        public int Y;
        public int Height;
        public int Width;
        public int SplitterDistance;
        public SerializableDictionary<string, object> FormSpecificSettings;

        #endregion

        #region Private methods

        /// <summary>
        /// Finds the first SplitContainer placed directly on the form, or one nested inside a
        /// BidBrowserModify2 within an ElementBrowserModify2. Returns null otherwise.
        /// </summary>
        private SplitContainer GetSplitter(Form form)
        {
            // Any exception while walking the controls is logged and null is returned, so a
            // missing splitter never blocks saving or restoring.
            try
            {
                foreach (var child in form.Controls)
                {
                    if (child is SplitContainer)
                    {
                        return child as SplitContainer;
                    }
                    else
                        if (child is ElementBrowserModify2)
                        {
                            foreach (Control element in (child as ElementBrowserModify2).Controls)
                            {
                                foreach (Control control in element.Controls)
                                {
                                    if (control is BidBrowserModify2)
                                    {
                                        foreach (var splitter in control.Controls)
                                        {
                                            if (splitter is SplitContainer)
                                            {
                                                return splitter as SplitContainer;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                }
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" GetSplitter(System.Windows.Forms.Form form)  ", e);
            }
            return null;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Set form data
        /// </summary>
        /// <param name="form">Form</param>
        public void SetData(Form form)
        {
            // The window is clamped onto the primary screen. For example, with a width of 1920, X
            // = 1500 and Width = 600 gives 2100 > 1920, so X becomes 1320. A Width of 2500 gives
            // Math.Max(0, -580) = 0.
            if (X < 0)
                X = 0;
            if (Y < 0)
                Y = 0;
            int maxX = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width;
            int maxY = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height;
            if (X + Width > maxX)
                X = Math.Max(0, maxX - Width);
            if (Y + Height > maxY)
                Y = Math.Max(0, maxY - Height);
            // Layout is suspended while size, location and splitter change, and resumed once at
            // the end.
            form.SuspendLayout();
            form.Size = new Size(Width, Height);
            form.Location = new Point(X, Y);
            SplitContainer sc = GetSplitter(form);
            // A SplitterDistance of 0, the field's default, is treated as not saved and leaves the
            // splitter as it is.
            if (sc != null && SplitterDistance > 0)
            {
                sc.SplitterDistance = SplitterDistance;
            }
            ISettingsProvider settingsProvider = form as ISettingsProvider;
            // Assigned even when FormSpecificSettings is null.
            if (settingsProvider != null)
                settingsProvider.Settings = FormSpecificSettings;

            form.ResumeLayout();
        }

        #endregion



    }
}
