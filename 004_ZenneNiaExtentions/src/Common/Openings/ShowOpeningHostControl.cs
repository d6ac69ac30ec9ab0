using System.Windows.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;

namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// The saved configurations of the openings browser, with a check box beside them that shows or
    /// hides the openings' host rows in the grid.
    /// </summary>
    public class ShowOpeningHostControl : MultiConfigurationController2
    {
        public CheckBox _checkBoxShowHideHost = new CheckBox
        {
            Name = "checkBoxShowHideHost",
            Text = Localization.GetString("checkBoxShowOpeningHost", "Show hosts"),
            AutoSize = true,
            Anchor = AnchorStyles.Left
        };

        public ShowOpeningHostControl(string configurationFolder) : base(configurationFolder)
        {
        }

        /// <summary>The check box stands beside the tree's grouping button.</summary>
        public override void InitController(ref ElementBrowserModify2 elementBrowser, bool full = true)
        {
            base.InitController(ref elementBrowser, full);
            TableLayoutPanel panel = elementBrowser.bidBrowser.tableLayoutPanelGrouping;
            if (panel.Controls.Contains(_checkBoxShowHideHost))
                return;
            panel.ColumnCount++;
            panel.Controls.Add(_checkBoxShowHideHost, panel.ColumnCount - 1, 0);
        }
    }
}
