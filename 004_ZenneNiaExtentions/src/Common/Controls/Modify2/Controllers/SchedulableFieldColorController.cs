using System;
using System.Windows.Forms;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    /// <summary>
    /// A check box beside a browser's configuration controls that turns the colouring of the
    /// columns a schedule can show on and off.
    /// </summary>
    public class SchedulableFieldColorController
    {
        private readonly Action<bool> _checkChanged;
        private CheckBox _checkBox;

        public SchedulableFieldColorController(Action<bool> checkChanged)
        {
            _checkChanged = checkChanged;
        }

        /// <summary>Adds the check box to the configuration controls' panel.</summary>
        public void RefreshControls(TableLayoutPanel panel)
        {
            if (panel == null)
                return;
            _checkBox = new CheckBox { Name = "checkBoxSchedulableFieldColor", Text = Localization.GetString("checkBoxSchedulableFieldColor"), AutoSize = true, Anchor = AnchorStyles.Left };
            _checkBox.CheckedChanged += OnCheckChanged;
            panel.ColumnCount++;
            panel.ColumnStyles.Add(new ColumnStyle());
            panel.Controls.Add(_checkBox, panel.ColumnCount - 1, 0);
        }

        public void OnCheckChanged(object sender, EventArgs e)
        {
            _checkChanged(_checkBox != null && _checkBox.Checked);
        }

        public int GetWidth()
        {
            return _checkBox == null ? 0 : _checkBox.Width;
        }
    }
}
