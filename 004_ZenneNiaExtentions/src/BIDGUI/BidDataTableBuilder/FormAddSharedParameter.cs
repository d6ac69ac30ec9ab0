/*
 * Builds in code a dialog for defining one new shared parameter: a two-column table of captioned
 * inputs above a right-aligned OK/Cancel row. The discipline combo fills the type combo from the
 * dictionary passed in, and the group combo lists every BuiltInParameterGroup. The file fields
 * start from the saved shared parameter settings and are disabled while the tools' file box is
 * ticked. On OK the input is checked, ParameterForCreation and Settings are set and the settings
 * saved, and then the virtual Accept decides whether the dialog closes with OK, so a subclass can
 * do the actual creation there.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.BIDGUI.BidDataTableBuilder
{
    /// <summary>
    /// A new shared parameter: its name (not one the project has), type (by discipline), group and
    /// instance or type binding, and the shared parameter file it goes to: the tools' file, or a
    /// file and group of the user's (kept as the shared parameter settings).
    /// </summary>
    public class FormAddSharedParameter : Form
    {
        /// <summary>
        /// Protected so that subclasses can act on this document in Accept.
        /// </summary>
        protected readonly Document _document;
        /// <summary>
        /// These are names the new parameter must not take. List.Contains compares exactly, so a
        /// name that differs only in case passes the check.
        /// </summary>
        private readonly List<string> _existingParameters;
        /// <summary>
        /// Maps each discipline name to its parameter types. The keys fill the discipline combo and
        /// are looked up again by its SelectedIndexChanged handler.
        /// </summary>
        private readonly Dictionary<string, List<ParameterType>> _parameterTypes;

        public TextBox textBoxName = new TextBox { Dock = DockStyle.Fill };
        public ComboBox comboBoxDiscipline = new ComboBox { Dock = DockStyle.Fill, DropDownStyle = ComboBoxStyle.DropDownList };
        public ComboBox comboBoxType = new ComboBox { Dock = DockStyle.Fill, DropDownStyle = ComboBoxStyle.DropDownList };
        public ComboBox comboBoxGroup = new ComboBox { Dock = DockStyle.Fill, DropDownStyle = ComboBoxStyle.DropDownList };
        public RadioButton radioButtonInstance = new RadioButton { Text = Localization.GetString("globalCaptionInstance", "Instance"), Checked = true, AutoSize = true };
        public RadioButton radioButtonType = new RadioButton { Text = Localization.GetString("globalCaptionType", "Type"), AutoSize = true };
        public CheckBox checkBoxUseGeneral = new CheckBox { Text = Localization.GetString("checkBoxUseGeneralSharedParameterFile", "Tools' shared parameter file"), AutoSize = true };
        public TextBox textBoxFile = new TextBox { Dock = DockStyle.Fill };
        public TextBox textBoxFileGroup = new TextBox { Dock = DockStyle.Fill };
        public Button buttonOK = new Button { Text = Localization.GetString("buttonOK", "OK") };

        /// <summary>The parameter to create, after OK.</summary>
        public ParameterInfo ParameterForCreation { get; private set; }

        /// <summary>The shared parameter file to use, after OK.</summary>
        public SharedParametersSettings Settings { get; private set; }

        public FormAddSharedParameter(Document document, List<string> existingParameters, Dictionary<string, List<ParameterType>> parameterTypes)
        {
            _document = document;
            // A null list becomes empty, so every name passes the duplicate check.
            _existingParameters = existingParameters ?? new List<string>();
            _parameterTypes = parameterTypes;
            Text = Localization.GetString("menuItemCreateSharedParameters");
            Width = 420;
            Height = 340;

            TableLayoutPanel table = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2 };
            table.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            AddRow(table, "globalCaptionParameterName", textBoxName);
            AddRow(table, "globalCaptionDiscipline", comboBoxDiscipline);
            AddRow(table, "globalCaptionParameterType", comboBoxType);
            AddRow(table, "globalCaptionParameterGroup", comboBoxGroup);
            FlowLayoutPanel binding = new FlowLayoutPanel { AutoSize = true };
            binding.Controls.AddRange(new Control[] { radioButtonInstance, radioButtonType });
            AddRow(table, "globalCaptionBinding", binding);
            // The checkbox gets a row of its own spanning both columns; RowCount++ reserves that
            // row the same way AddRow does.
            table.Controls.Add(checkBoxUseGeneral, 0, table.RowCount++);
            table.SetColumnSpan(checkBoxUseGeneral, 2);
            AddRow(table, "globalCaptionSharedParameterFile", textBoxFile);
            AddRow(table, "globalCaptionSharedParameterGroup", textBoxFileGroup);

            Button cancel = new Button { Text = Localization.GetString("buttonCancel", "Cancel"), DialogResult = DialogResult.Cancel };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            buttons.Controls.AddRange(new Control[] { cancel, buttonOK });
            Controls.Add(table);
            Controls.Add(buttons);
            AcceptButton = buttonOK;
            CancelButton = cancel;

            comboBoxDiscipline.Items.AddRange(parameterTypes.Keys.Cast<object>().ToArray());
            comboBoxDiscipline.SelectedIndexChanged += (s, e) =>
            {
                comboBoxType.Items.Clear();
                comboBoxType.Items.AddRange(_parameterTypes[(string)comboBoxDiscipline.SelectedItem].Cast<object>().ToArray());
                comboBoxType.SelectedIndex = 0;
            };
            // Selecting the first discipline after the handler is attached fills the type combo at
            // once. With no disciplines both combos stay empty, and OK then returns without
            // closing because no type is chosen.
            if (comboBoxDiscipline.Items.Count > 0)
                comboBoxDiscipline.SelectedIndex = 0;
            comboBoxGroup.Items.AddRange(Enum.GetValues(typeof(BuiltInParameterGroup)).Cast<object>().ToArray());
            // PG_DATA is the preselected group.
            comboBoxGroup.SelectedItem = BuiltInParameterGroup.PG_DATA;

            SharedParametersSettings settings = SharedParametersSettings.OpenSettings();
            checkBoxUseGeneral.Checked = settings.UseGeneral;
            textBoxFile.Text = settings.File;
            textBoxFileGroup.Text = settings.Group;
            // The file and group boxes are editable only while the tools' file is not used. The
            // next statement applies the same rule once for the loaded settings, because Checked
            // was set before this handler was attached.
            checkBoxUseGeneral.CheckedChanged += (s, e) => textBoxFile.Enabled = textBoxFileGroup.Enabled = !checkBoxUseGeneral.Checked;
            textBoxFile.Enabled = textBoxFileGroup.Enabled = !checkBoxUseGeneral.Checked;
            buttonOK.Click += buttonOK_Click;
        }

        private static void AddRow(TableLayoutPanel table, string captionCode, Control control)
        {
            // RowCount++ returns the current count as the new row index and grows the table by
            // one, so rows stack in the order of the calls.
            int row = table.RowCount++;
            table.Controls.Add(new Label { Text = Localization.GetString(captionCode), AutoSize = true, Anchor = AnchorStyles.Left }, 0, row);
            table.Controls.Add(control, 1, row);
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // The name is trimmed before every check. An empty name, or no chosen type, leaves the
            // dialog open without a message.
            string name = textBoxName.Text.Trim();
            if (name.Length == 0 || comboBoxType.SelectedItem == null)
                return;
            // A duplicate name shows a warning with the name filled in and keeps the dialog open.
            if (_existingParameters.Contains(name))
            {
                MessageBoxUtilities.ShowText(string.Format(Localization.GetString("messageSharedParametersExist"), name), MessageBoxIcon.Exclamation);
                return;
            }
            ParameterForCreation = new ParameterInfo
            {
                Name = name,
                ParameterType = (ParameterType)comboBoxType.SelectedItem,
                ParameterGroup = (BuiltInParameterGroup)comboBoxGroup.SelectedItem,
                Instance = radioButtonInstance.Checked
            };
            // The settings are saved before Accept runs, so they are kept even when Accept returns
            // false and the dialog stays open.
            Settings = new SharedParametersSettings(checkBoxUseGeneral.Checked, textBoxFile.Text.Trim(), textBoxFileGroup.Text.Trim());
            Settings.Save();
            // Only when Accept returns true does the dialog close with OK. Otherwise
            // ParameterForCreation and Settings keep the values just set.
            if (!Accept())
                return;
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>What is done with the chosen parameter before the dialog closes with OK; false keeps it open.</summary>
        protected virtual bool Accept()
        {
            // The base form creates nothing and always accepts.
            return true;
        }
    }
}
