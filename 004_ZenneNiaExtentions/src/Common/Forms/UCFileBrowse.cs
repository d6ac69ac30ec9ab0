/*
 * A user control made of a label, a path text box and a hidden combo box sharing one cell, and a
 * Browse button. The click handler opens a file picker restricted by Filter and writes an existing
 * chosen file into whichever path control is visible. Control texts are localized when not in
 * design mode.
 */
using System;
using System.Windows.Forms;
using System.IO;
using ZenneNia.Extentions.Utilities;
using Mui = Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Forms
{
    public partial class UCFileBrowse : UserControl
    {
        /// <summary>
        /// A standard file-dialog filter of the form "description|pattern"; callers may replace it
        /// before Browse is clicked.
        /// </summary>
        public string Filter = 
            "XML files (*.xml)|*.xml";

        public UCFileBrowse()
        {
            InitializeComponent();
            if (DesignMode == false)
            {
                Mui.Localization.SetControlsText(this);
            }
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {

            // The two visibility checks are independent, so if both controls were visible, two
            // dialogs would open in turn.
            if (textBoxPath.Visible)
            {
                string selectedPath =
                BrowseUtilities.BrowseForFilePath(
                    textBoxPath.Text.Trim(),
                    Filter,
                    false, true);

                // A cancelled dialog or a path to a file that no longer exists leaves the current
                // text unchanged.
                if (string.IsNullOrWhiteSpace(selectedPath) == false && File.Exists(selectedPath))
                {
                    textBoxPath.Text = selectedPath;
                }
            }

            if (comboBoxPath.Visible)
            {
                string selectedPath = BrowseUtilities.BrowseForFilePath(
                    comboBoxPath.SelectedText.Trim(),
                    Filter,
                    false, 
                    true);

                if (string.IsNullOrWhiteSpace(selectedPath) == false && File.Exists(selectedPath))
                {
                    // A path is added to the list only once, then selected, so repeated browsing
                    // does not grow duplicates.
                    if (comboBoxPath.Items.Contains(selectedPath) == false)
                    {
                        comboBoxPath.Items.Add(selectedPath);
                    }
                    comboBoxPath.SelectedItem = selectedPath;
                }
            }
        }
    }
}
