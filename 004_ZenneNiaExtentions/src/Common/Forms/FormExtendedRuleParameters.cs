using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using TelveTor.ElementUtils;
using TelveTor.Global;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.InsertElements.VirtualGrid;

namespace ZenneNia.Extentions.Common.Forms
{
    /// <summary>
    /// The rule-parameter dialog with more to it: values loaded from another settings file
    /// (ExitCode SuccessfulyLoadFromConfigParameterFile, for the caller to reopen it), outside
    /// handlers for cell clicks and for checking the values before OK, and, for a virtual grid, an
    /// Apply button, its button parameters (the wall picker closes with ExitCode pickNewWall, the
    /// others with SelectWall) and the check of typed numbers against the grid's rules.
    /// </summary>
    public class FormExtendedRuleParameters : FormRuleParameters
    {
        public Button buttonApply;
        protected Button buttonLoad;

        /// <summary>Set by the caller's Apply handler once the values were applied.</summary>
        public bool applyPerformed;
        public FormExitCodes ExitCode = FormExitCodes.ok;
        /// <summary>Whether the form opens at the mouse.</summary>
        public bool LocateOnMousePoint;

        public event DataGridViewCellEventHandler ExternalCellClickEventHandler;
        /// <summary>Raised on OK with the refreshed set as sender; Cancel keeps the dialog open.</summary>
        public event CancelEventHandler ExternalFormValidator;

        private readonly Func<string, double, bool> _checkMethod;
        private readonly IVirtualGridManager _vgManager;

        public FormExtendedRuleParameters(RuleParameterSet parameterSet, string formText, bool columnHeadersVisible, Document document)
            : this(parameterSet, formText, columnHeadersVisible, document, null, VirtualGridType.Supply, null)
        {
        }

        /// <param name="checkMethod">Whether a number typed for the parameter of that name is allowed.</param>
        /// <param name="gridType">The kind of grid the parameters are of.</param>
        /// <param name="vgManager">The virtual grid the parameters are of; null for other sets.</param>
        public FormExtendedRuleParameters(RuleParameterSet parameterSet, string formText, bool columnHeadersVisible, Document document,
            Func<string, double, bool> checkMethod, VirtualGridType gridType, IVirtualGridManager vgManager)
            : base(parameterSet, formText, columnHeadersVisible, document)
        {
            _checkMethod = checkMethod;
            _vgManager = vgManager;

            buttonApply = new Button { Anchor = AnchorStyles.Bottom | AnchorStyles.Right, Location = new Point(buttonOK.Left - 81, buttonOK.Top), Name = "buttonApply", Size = new Size(75, 23), Text = Localization.GetString("gApply") };
            Controls.Add(buttonApply);
            buttonLoad = new Button { Anchor = AnchorStyles.Bottom | AnchorStyles.Left, Location = new Point(12, buttonOK.Top), Name = "buttonLoad", Size = new Size(75, 23), Text = Localization.GetString("gLoad") };
            Controls.Add(buttonLoad);
            buttonApply.Visible = vgManager != null;

            buttonLoad.Click += buttonLoad_Click;
            dgData.CellContentClick += dgData_CellContentClick;
            dgData.CellClick += (s, e) => { if (ExternalCellClickEventHandler != null) ExternalCellClickEventHandler(s, e); };
            dgData.CellValidating += dgData_CellValidating;
            Load += (s, e) =>
            {
                if (!LocateOnMousePoint)
                    CenterToScreen();
            };
        }

        /// <summary>Hides the Apply button.</summary>
        public void HideButtons()
        {
            buttonApply.Visible = false;
        }

        /// <summary>A button parameter of a virtual grid closes the dialog for the caller to act on it.</summary>
        private void dgData_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (_vgManager == null || e.RowIndex < 0 || !(dgData.Rows[e.RowIndex].Cells[e.ColumnIndex] is DataGridViewButtonCell)
                || dgData.Rows[e.RowIndex].Cells[e.ColumnIndex].ReadOnly)
                return;
            RefreshParameterSet();
            string name = dgData.Rows[e.RowIndex].Cells["Name"].Value as string;
            CloseWith(name == "boundingWallPicker" ? FormExitCodes.pickNewWall : FormExitCodes.SelectWall);
        }

        private void CloseWith(FormExitCodes exitCode)
        {
            ExitCode = exitCode;
            DialogResult = DialogResult.Retry;
            Close();
        }

        protected override void gOK_Click(object sender, EventArgs e)
        {
            RefreshParameterSet();
            if (ExternalFormValidator != null)
            {
                CancelEventArgs args = new CancelEventArgs();
                ExternalFormValidator(ParameterSet, args);
                if (args.Cancel)
                    return;
            }
            base.gOK_Click(sender, e);
        }

        /// <summary>
        /// Takes the values of the parameters of the same name from a chosen settings file, saves
        /// the set and closes with SuccessfulyLoadFromConfigParameterFile.
        /// </summary>
        private void buttonLoad_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dialog = new OpenFileDialog { Filter = "XML|*.xml" })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK)
                    return;
                LoadFromFile(dialog.FileName);
            }
        }

        public void LoadFromFile(string fileName)
        {
            RuleParameterSet loaded = RuleParameterSet.Deserialize(fileName);
            if (loaded == null || loaded.RuleParameters == null)
            {
                Utilities.MessageBoxUtilities.ShowMessage("messageCantReadFile", MessageBoxIcon.Warning);
                return;
            }
            foreach (RuleParameter source in loaded.RuleParameters)
            {
                RuleParameter target = ParameterSet.GetRuleParameter(source.Name);
                if (target == null)
                    continue;
                target.ValueString = source.ValueString;
                target.ValueDouble = source.ValueDouble;
            }
            if (!string.IsNullOrEmpty(ParameterSet.SerializationName))
                ParameterSet.Serialize(ParameterSet.SerializationName);
            CloseWith(FormExitCodes.SuccessfulyLoadFromConfigParameterFile);
        }

        /// <summary>A number the check refuses keeps the cell in editing.</summary>
        private void dgData_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            if (_checkMethod == null || dgData.Columns[e.ColumnIndex].Name != "Value")
                return;
            string name = dgData.Rows[e.RowIndex].Cells["Name"].Value as string;
            double value;
            if (name != null && double.TryParse(Convert.ToString(e.FormattedValue), NumberStyles.Float, CultureInfo.CurrentCulture, out value)
                && !_checkMethod(name, value))
            {
                dgData.Rows[e.RowIndex].ErrorText = Localization.GetString("messageWrongValue");
                e.Cancel = true;
            }
            else
                dgData.Rows[e.RowIndex].ErrorText = string.Empty;
        }
    }
}
