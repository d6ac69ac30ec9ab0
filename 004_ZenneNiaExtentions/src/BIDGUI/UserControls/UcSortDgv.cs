/*
 * Lets the user choose and order the fields of an ElementFilter, then saves that choice back to
 * the filter. Init fills a checkable list with the fields, and the up and down buttons move the
 * highlighted row one place. OK saves the checked field names in their on-screen order, with no
 * groups, and closes the hosting form with a dialog result. Init must run before OK, because only
 * Init sets the filter that OK writes to.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.DataSerializations;

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    /// <summary>
    /// The fields to sort by, in their order: the checked ones, moved up or down. OK saves them as
    /// the filter's selection and closes the dialog.
    /// </summary>
    public class UcSortDgv : UserControl
    {
        /// <summary>
        /// Set only by Init and used by the OK handler.
        /// </summary>
        private ElementFilter _filter;
        private readonly ListView listViewFields = new ListView { Name = "listViewFields", View = View.Details, CheckBoxes = true, FullRowSelect = true, HideSelection = false, MultiSelect = false, HeaderStyle = ColumnHeaderStyle.None, Dock = DockStyle.Fill };
        private readonly Button buttonUp = new Button { Name = "buttonUp", Text = "▲", Width = 30 };
        private readonly Button buttonDown = new Button { Name = "buttonDown", Text = "▼", Width = 30 };
        private readonly Button buttonOK = new Button { Name = "buttonOK", Text = Localization.GetString("buttonOK", "OK") };
        private readonly Button buttonCancel = new Button { Name = "buttonCancel", Text = Localization.GetString("buttonCancel", "Cancel") };

        public UcSortDgv()
        {
            // Details view shows item text only through a column, so one 150-pixel column is
            // added.
            listViewFields.Columns.Add("", 150);
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true };
            buttons.Controls.AddRange(new Control[] { buttonUp, buttonDown, buttonOK, buttonCancel });
            // The list is added before the bottom panel, so the panel docks first and the list
            // fills the rest of the space.
            Controls.Add(listViewFields);
            Controls.Add(buttons);
            buttonUp.Click += (s, e) => Move(-1);
            buttonDown.Click += (s, e) => Move(1);
            buttonOK.Click += buttonOK_Click;
            buttonCancel.Click += (s, e) => Close(DialogResult.Cancel);
        }

        /// <summary>The filter's fields, those selected before checked and first, in their order.</summary>
        public void Init(ElementFilter filter, ElementFilterSelected filterSelected)
        {
            _filter = filter;
            // A null selection or null field list means nothing is checked, and all fields keep
            // the filter's order.
            List<string> selected = filterSelected != null && filterSelected.Fields != null ? filterSelected.Fields : new List<string>();
            // Names for which GetField returns null are dropped. For example, if "B" is selected
            // and the filter's fields are A, B, C, the list is B, A, C with only B checked.
            IEnumerable<Field> fields = selected.Select(n => filter.GetField(n)).Where(f => f != null)
                .Concat(filter.Fields.Where(f => !selected.Contains(f.Name)));
            foreach (Field field in fields)
            {
                ListViewItem item = listViewFields.Items.Add(string.IsNullOrEmpty(field.Caption) ? field.Name : field.Caption);
                // The field name is kept apart from the caption shown, because OK saves names.
                item.Tag = field.Name;
                item.Checked = selected.Contains(field.Name);
            }
        }

        private void Move(int step)
        {
            if (listViewFields.SelectedItems.Count == 0)
                return;
            ListViewItem item = listViewFields.SelectedItems[0];
            int index = item.Index + step;
            // Moving up from row 0 or down from the last row does nothing.
            if (index < 0 || index >= listViewFields.Items.Count)
                return;
            listViewFields.Items.Remove(item);
            listViewFields.Items.Insert(index, item);
            // Reselecting keeps the same row active for repeated presses.
            item.Selected = true;
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // Only checked rows are saved, in their list order.
            _filter.SerializeSelected(new ElementFilterSelected
            {
                Fields = listViewFields.Items.Cast<ListViewItem>().Where(i => i.Checked).Select(i => (string)i.Tag).ToList(),
                Groups = new List<string>()
            });
            Close(DialogResult.OK);
        }

        private void Close(DialogResult result)
        {
            Form form = FindForm();
            // Outside a form there is nothing to close, so the result is not set.
            if (form == null)
                return;
            form.DialogResult = result;
            form.Close();
        }
    }
}
