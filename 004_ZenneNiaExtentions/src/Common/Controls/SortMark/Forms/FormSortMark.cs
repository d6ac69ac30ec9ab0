/*
 * Shows and edits sort-mark setups for a presenter. The presenter listens to the six events and
 * feeds the dialog through LoadConfigurations, SetConfiguration and LoadConfiguration, while Apply
 * writes the controls back into the chosen setup object. Save and save-as run Apply before raising
 * their event, rename and delete do not, and OK runs Apply and then raises
 * SetDefaultConfiguration. Parameters are copied from the list the elements offer into ordered
 * sort and mark lists, and Remove, Up and Down act on whichever of those two lists last had focus.
 * The window's place and size are restored on load and stored on close.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.Common.ConfigurationFiles;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Common.Controls.SortMark.Config.Enums;
using ZenneNia.Extentions.Common.Controls.SortMark.Controls;
using ZenneNia.Extentions.Common.FormSettings;
using Localization = Tallenex.Mui.Localization;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Forms
{
    /// <summary>
    /// The sort-mark dialog: the saved setups (chosen, saved, saved as, renamed, deleted through its
    /// presenter) and the shown setup's sort parameters, mark parameters, number format and value
    /// marks. OK writes the dialog into the chosen setup, which becomes the default.
    /// </summary>
    public class FormSortMark : Form, IConfigurationView<DeserializedObjectFromFile<SMConfig>>
    {
        /// <summary>
        /// Raised when the user picks another setup, but not while LoadConfigurations refills the
        /// list.
        /// </summary>
        public event EventHandler ConfigurationChanged;
        public event EventHandler NewConfiguration;
        public event EventHandler SaveConfiguration;
        public event EventHandler DeleteConfiguration;
        public event EventHandler RenameConfiguration;
        public event EventHandler SetDefaultConfiguration;

        public UIApplication _uiApp;
        /// <summary>
        /// Passed to SetSortByLines of each setup that is shown, so it must be set before
        /// LoadConfiguration.
        /// </summary>
        public bool setSortByLines;
        /// <summary>
        /// Read in OnLoad: when true, the window's top-left corner goes to the mouse pointer,
        /// overriding the centred and saved positions.
        /// </summary>
        public bool SetFormLocationByMouse;
        public SMPredefinedParameters PredefinedParameters;

        public SMConfigurationControl configurationControl = new SMConfigurationControl { Dock = DockStyle.Top };
        public ListBox listBoxParameters = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
        public ListBox listBoxSortParameters = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
        public ListBox listBoxMarkParameters = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
        public Button buttonAddSort = new Button { Text = "Sort by >", AutoSize = true };
        public Button buttonAddMark = new Button { Text = "Mark from >", AutoSize = true };
        public Button buttonRemove = new Button { Text = "< Remove", AutoSize = true };
        public Button buttonUp = new Button { Text = "Up", AutoSize = true };
        public Button buttonDown = new Button { Text = "Down", AutoSize = true };
        public TextBox textBoxPrefix = new TextBox();
        public TextBox textBoxSeparator = new TextBox { Width = 40 };
        public TextBox textBoxSuffix = new TextBox();
        /// <summary>
        /// Minimum stays at the default 0, so start numbers run from 0 to 1000000.
        /// LoadConfiguration clamps stored values into this range.
        /// </summary>
        public NumericUpDown numericStart = new NumericUpDown { Maximum = 1000000, Width = 70 };
        /// <summary>
        /// Digits run from 1 to 9, in line with the floor of one that SMNumbering applies.
        /// </summary>
        public NumericUpDown numericDigits = new NumericUpDown { Minimum = 1, Maximum = 9, Width = 50 };
        public CheckBox checkBoxSubNumbering = new CheckBox { AutoSize = true };
        /// <summary>
        /// The add row lets the user enter a new value-mark line. While it is empty its cells hold
        /// no value, so Apply skips it.
        /// </summary>
        public DataGridView dataGridViewEnums = new DataGridView { Dock = DockStyle.Bottom, Height = 110, AllowUserToAddRows = true, RowHeadersVisible = false };
        public Button buttonOK = new Button { Text = "OK", DialogResult = DialogResult.OK };
        public Button buttonCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };

        /// <summary>
        /// The parameters the elements offer. Setups are trimmed to them, and value-mark rows are
        /// matched to them by ID when shown and by display name when applied.
        /// </summary>
        private readonly SMParameters _parameters;
        /// <summary>
        /// The list that last got focus. Remove, Up and Down act on it and ignore the
        /// available-parameter list.
        /// </summary>
        private ListBox _lastList;
        /// <summary>
        /// True while the setup list is refilled, so clearing and adding items do not raise
        /// ConfigurationChanged.
        /// </summary>
        private bool _loading;

        /// <summary>
        /// parameters: those the elements offer; allElements: whether all the category's elements are
        /// numbered (else count of them).
        /// </summary>
        public FormSortMark(SMParameters parameters, ref SMConfig config, bool allElements, int count)
        {
            _parameters = parameters;
            PredefinedParameters = config.PredefinedParameters;
            Text = Localization.GetString("FormSortMark_TabPageSortMark", "Sort mark");
            ClientSize = new Size(760, 520);
            MinimizeBox = false;
            ShowInTaskbar = false;

            // The available list keeps every offered parameter; adding one to the sort or mark
            // list does not remove it here.
            listBoxParameters.Items.AddRange(parameters.Cast<object>().ToArray());
            foreach (ListBox list in new[] { listBoxParameters, listBoxSortParameters, listBoxMarkParameters })
                list.Enter += (s, e) => _lastList = (ListBox)s;

            // Four columns: available parameters at 40%, the move buttons sized to fit, then the
            // sort and mark lists at 30% each. Row 0 holds the captions.
            TableLayoutPanel lists = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 4, RowCount = 2 };
            lists.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 40));
            lists.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            lists.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 30));
            lists.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 30));
            lists.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            lists.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            lists.Controls.Add(new Label { Text = Localization.GetString("globalCaptionParameters", "Parameters"), AutoSize = true }, 0, 0);
            lists.Controls.Add(new Label { Text = Localization.GetString("SortMark_SortBy", "Sort by"), AutoSize = true }, 2, 0);
            lists.Controls.Add(new Label { Text = Localization.GetString("SortMark_MarkFrom", "Mark from"), AutoSize = true }, 3, 0);
            lists.Controls.Add(listBoxParameters, 0, 1);
            FlowLayoutPanel moves = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true };
            moves.Controls.AddRange(new Control[] { buttonAddSort, buttonAddMark, buttonRemove, buttonUp, buttonDown });
            lists.Controls.Add(moves, 1, 1);
            lists.Controls.Add(listBoxSortParameters, 2, 1);
            lists.Controls.Add(listBoxMarkParameters, 3, 1);

            FlowLayoutPanel format = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true };
            format.Controls.AddRange(new Control[] {
                new Label { Text = Localization.GetString("SortMark_Prefix", "Prefix"), AutoSize = true }, textBoxPrefix,
                new Label { Text = Localization.GetString("SortMark_Separator", "Separator"), AutoSize = true }, textBoxSeparator,
                new Label { Text = Localization.GetString("SortMark_StartNumber", "Start"), AutoSize = true }, numericStart,
                new Label { Text = Localization.GetString("SortMark_Digits", "Digits"), AutoSize = true }, numericDigits,
                new Label { Text = Localization.GetString("SortMark_Suffix", "Suffix"), AutoSize = true }, textBoxSuffix, checkBoxSubNumbering });
            checkBoxSubNumbering.Text = Localization.GetString("SortMark_SubNumbering", "Sub-numbering");

            // Only parameters stored as integers can have value marks. The cell value is the
            // display name, which Apply maps back to the first parameter with that name.
            dataGridViewEnums.Columns.Add(new DataGridViewComboBoxColumn
            {
                Name = "Parameter", HeaderText = Localization.GetString("globalCaptionParameter", "Parameter"), Width = 300,
                DataSource = parameters.Where(p => p.StorageType == SMParameter.ParameterStorageType.Integer).Select(p => p.DisplayName).ToList()
            });
            dataGridViewEnums.Columns.Add(new DataGridViewTextBoxColumn { Name = "Marks", HeaderText = Localization.GetString("SortMark_ValueMarks", "Marks of the values 0, 1, 2, ... (comma-separated)"), Width = 400 });

            Label labelElements = new Label { Dock = DockStyle.Bottom, AutoSize = true, Padding = new Padding(3),
                Text = allElements ? Localization.GetString("SortMark_AllElements", "All elements of the category: ") + count
                    : Localization.GetString("SortMark_SelectedElements", "Selected elements: ") + count };
            FlowLayoutPanel buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Bottom, AutoSize = true };
            buttons.Controls.Add(buttonCancel);
            buttons.Controls.Add(buttonOK);
            AcceptButton = buttonOK;
            CancelButton = buttonCancel;

            // WinForms docks the last-added control first, so the OK/Cancel row sits at the very
            // bottom, with the element count, the value-mark grid and the format row stacked above
            // it. The setup chooser takes the top, and the lists, added first, fill what is left.
            Controls.Add(lists);
            Controls.Add(configurationControl);
            Controls.Add(format);
            Controls.Add(dataGridViewEnums);
            Controls.Add(labelElements);
            Controls.Add(buttons);

            configurationControl.comboBoxConfigurations.DropDownStyle = ComboBoxStyle.DropDownList;
            // Each item is a file wrapper, so the list shows the setup's name rather than the
            // wrapper's text.
            configurationControl.comboBoxConfigurations.Format += (s, e) => e.Value = ((DeserializedObjectFromFile<SMConfig>)e.ListItem).Item.ConfigurationName;
            configurationControl.comboBoxConfigurations.SelectedIndexChanged += (s, e) => { if (!_loading) ConfigurationChanged?.Invoke(this, EventArgs.Empty); };
            // Save and save-as first write the dialog into the selected setup, so the presenter
            // gets the edited values. Rename and delete leave the setup as loaded.
            configurationControl.buttonSaveAs.Click += (s, e) => Raise(NewConfiguration, true);
            configurationControl.buttonSave.Click += (s, e) => Raise(SaveConfiguration, true);
            configurationControl.buttonRename.Click += (s, e) => Raise(RenameConfiguration, false);
            configurationControl.buttonDelete.Click += (s, e) => Raise(DeleteConfiguration, false);
            buttonAddSort.Click += (s, e) => AddSelected(listBoxSortParameters);
            buttonAddMark.Click += (s, e) => AddSelected(listBoxMarkParameters);
            // Removes only from the sort or mark list, and only when an item there is selected.
            buttonRemove.Click += (s, e) => { if (_lastList != null && _lastList != listBoxParameters && _lastList.SelectedIndex >= 0) _lastList.Items.RemoveAt(_lastList.SelectedIndex); };
            buttonUp.Click += (s, e) => Move(-1);
            buttonDown.Click += (s, e) => Move(1);
            // Apply runs before the event so the default setup holds the edits. The button's
            // DialogResult then closes the dialog.
            buttonOK.Click += (s, e) => { Apply(); Raise(SetDefaultConfiguration, false); };
        }

        /// <summary>
        /// When disabled, sub-numbering is shown unchecked and stored as off, whatever the setup
        /// held.
        /// </summary>
        public bool EnableSubNumbering
        {
            get { return checkBoxSubNumbering.Enabled; }
            set { checkBoxSubNumbering.Enabled = value; }
        }

        /// <summary>
        /// Hiding the grid does not clear it, and Apply still reads its rows.
        /// </summary>
        public bool EnableEnums
        {
            get { return dataGridViewEnums.Visible; }
            set { dataGridViewEnums.Visible = value; }
        }

        public DeserializedObjectFromFile<SMConfig> SelectedConfiguration
        {
            // Null when nothing is chosen.
            get { return configurationControl.comboBoxConfigurations.SelectedItem as DeserializedObjectFromFile<SMConfig>; }
            set { configurationControl.comboBoxConfigurations.SelectedItem = value; }
        }

        public void LoadConfigurations(IEnumerable<DeserializedObjectFromFile<SMConfig>> configurations)
        {
            // Guards the Clear and AddRange so the presenter sees no ConfigurationChanged. A null
            // list leaves the combo empty.
            _loading = true;
            configurationControl.comboBoxConfigurations.Items.Clear();
            if (configurations != null)
                configurationControl.comboBoxConfigurations.Items.AddRange(configurations.Cast<object>().ToArray());
            _loading = false;
        }

        /// <summary>Selects the setup with the item's GUID (the list may hold other objects of it).</summary>
        public void SetConfiguration(DeserializedObjectFromFile<SMConfig> item)
        {
            ComboBox combo = configurationControl.comboBoxConfigurations;
            // Setups are matched by GUID, not by reference. A null item or an unknown GUID falls
            // back to the first setup, and an empty list gives null.
            object found = item == null ? null : combo.Items.Cast<DeserializedObjectFromFile<SMConfig>>().FirstOrDefault(c => c.Item.ConfigurationGUID == item.Item.ConfigurationGUID);
            if (found == null && combo.Items.Count > 0)
                found = combo.Items[0];
            // Assigning the item that is already selected raises no SelectedIndexChanged, so the
            // setup is shown directly here. Otherwise the assignment below raises
            // ConfigurationChanged.
            if (found != null && combo.SelectedItem == found)
                LoadConfiguration((DeserializedObjectFromFile<SMConfig>)found);
            combo.SelectedItem = found;
        }

        /// <summary>Shows the setup; its parameters that the elements do not offer are left out.</summary>
        public void LoadConfiguration(DeserializedObjectFromFile<SMConfig> configuration)
        {
            if (configuration == null)
                return;
            SMConfig config = configuration.Item;
            // Both calls change the setup object itself, so Apply and any later save see the
            // trimmed lists.
            config.SetSortByLines(setSortByLines);
            config.FixAndRemoveNonAvailableParams(_parameters);
            Fill(listBoxSortParameters, config.SortParameters);
            Fill(listBoxMarkParameters, config.MarkParameters);
            textBoxPrefix.Text = config.Prefix;
            textBoxSeparator.Text = config.Separator;
            textBoxSuffix.Text = config.Suffix;
            // NumericUpDown throws on a value outside its range, so stored values are clamped: a
            // start of -5 shows as 0, and 12 digits show as 9.
            numericStart.Value = Math.Max(numericStart.Minimum, Math.Min(numericStart.Maximum, config.StartNumber));
            numericDigits.Value = Math.Max(numericDigits.Minimum, Math.Min(numericDigits.Maximum, config.Digits));
            checkBoxSubNumbering.Checked = config.SubNumbering && EnableSubNumbering;
            dataGridViewEnums.Rows.Clear();
            foreach (SMEnum values in config.Enums)
            {
                // A value-mark entry whose parameter the elements do not offer is not shown. It is
                // dropped from the setup at the next Apply, which rebuilds Enums from the grid.
                SMParameter parameter = _parameters.FirstOrDefault(p => p.ID() == values.ParameterID);
                if (parameter != null)
                    dataGridViewEnums.Rows.Add(parameter.DisplayName, string.Join(", ", values.Marks));
            }
        }

        /// <summary>Writes the dialog into the chosen setup.</summary>
        private void Apply()
        {
            DeserializedObjectFromFile<SMConfig> selected = SelectedConfiguration;
            if (selected == null)
                return;
            SMConfig config = selected.Item;
            // Both lists are replaced by new collections in the order shown, which is the sort
            // priority and the mark order.
            config.SortParameters = Read(listBoxSortParameters);
            config.MarkParameters = Read(listBoxMarkParameters);
            config.Prefix = textBoxPrefix.Text;
            config.Separator = textBoxSeparator.Text;
            config.Suffix = textBoxSuffix.Text;
            config.StartNumber = (int)numericStart.Value;
            config.Digits = (int)numericDigits.Value;
            config.SubNumbering = checkBoxSubNumbering.Checked && EnableSubNumbering;
            config.Enums.Clear();
            foreach (DataGridViewRow row in dataGridViewEnums.Rows)
            {
                // The add row and rows with no parameter chosen give null here and are skipped.
                SMParameter parameter = _parameters.FirstOrDefault(p => p.DisplayName == row.Cells["Parameter"].Value as string);
                string marks = row.Cells["Marks"].Value as string;
                // A parameter already in Enums is skipped, so the upper row wins. Marks ' A, B ,C'
                // split into 'A', 'B' and 'C', while 'A,,B' keeps an empty middle mark.
                if (parameter != null && !string.IsNullOrWhiteSpace(marks) && config.Enums[parameter.ID()] == null)
                    config.Enums.Add(new SMEnum { ParameterID = parameter.ID(), Marks = marks.Split(',').Select(m => m.Trim()).ToList() });
            }
        }

        private void Raise(EventHandler handler, bool apply)
        {
            if (apply)
                Apply();
            handler?.Invoke(this, EventArgs.Empty);
        }

        private void AddSelected(ListBox target)
        {
            // An item already in the target list is not added again.
            foreach (object parameter in listBoxParameters.SelectedItems)
            {
                if (!target.Items.Contains(parameter))
                    target.Items.Add(parameter);
            }
        }

        private void Move(int step)
        {
            ListBox list = _lastList;
            // Nothing moves unless an item is selected in the sort or mark list.
            if (list == null || list == listBoxParameters || list.SelectedIndex < 0)
                return;
            // Moving up the item at index 2 targets index 1; a move past either end does nothing.
            int index = list.SelectedIndex, target = index + step;
            if (target < 0 || target >= list.Items.Count)
                return;
            object item = list.Items[index];
            list.Items.RemoveAt(index);
            list.Items.Insert(target, item);
            // Reselecting the moved item lets repeated clicks keep moving it.
            list.SelectedIndex = target;
        }

        private static void Fill(ListBox list, SMParameters parameters)
        {
            list.Items.Clear();
            list.Items.AddRange(parameters.Cast<object>().ToArray());
        }

        private static SMParameters Read(ListBox list)
        {
            SMParameters result = new SMParameters();
            result.AddRange(list.Items.Cast<SMParameter>());
            return result;
        }

        /// <summary>The dialog opens where and as large as it was closed last (or at the mouse, when asked).</summary>
        protected override void OnLoad(EventArgs e)
        {
            // The window is centred on the primary screen's working area first. Saved settings may
            // then replace its place and size, and the mouse option overrides the place last.
            Rectangle screen = Screen.PrimaryScreen.WorkingArea;
            StartPosition = FormStartPosition.Manual;
            Location = new Point(screen.Left + (screen.Width - Width) / 2, screen.Top + (screen.Height - Height) / 2);
            FormSettingsManager.LoadFormData(this);
            if (SetFormLocationByMouse)
                Location = Cursor.Position;
            base.OnLoad(e);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // Stores place and size for the next OnLoad.
            FormSettingsManager.SaveFormData(this);
            base.OnFormClosed(e);
        }
    }
}
