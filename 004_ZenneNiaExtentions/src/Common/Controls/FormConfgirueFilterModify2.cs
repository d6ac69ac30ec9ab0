using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls.DataSerializations;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// The dialog around ElementFilterControlModify2, where the browser's grouping groups, fields and
    /// their order are chosen; the control saves the choice and closes the dialog with OK.
    /// </summary>
    public class FormConfgirueFilterModify2 : Form
    {
        private readonly ElementFilterControlModify2 elementFilter;

        public FormConfgirueFilterModify2(ElementFilter filter, ElementFilterSelected filterSelected, string caption)
        {
            elementFilter = new ElementFilterControlModify2 { Name = "elementFilter", Dock = DockStyle.Fill };
            Controls.Add(elementFilter);
            ClientSize = new System.Drawing.Size(420, 474);
            MinimumSize = new System.Drawing.Size(195, 350);
            Name = "FormConfgirueFilterModify2";
            ShowIcon = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = caption;
            elementFilter.Init(filter, filterSelected);
            Load += (sender, e) => elementFilter._isLoaded = true;
        }
    }
}
