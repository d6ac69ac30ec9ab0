/*
 * A dialog that calculates one formula for a Revit parameter over a set of elements and reports
 * which elements received a value. The constructor lists the offered names sorted and preloads the
 * kept formula's text. It ticks "keep" whenever a formulas object is passed. OK evaluates the text
 * for each element using the target parameter's storage type and converts double results from
 * display to internal units. It pairs each value with its element and skips elements that lack the
 * parameter or give null. On success it sets FormulasForParameter and UpdateFormulas for the
 * caller, which decides whether to store them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.UnitUtilities;
using Form = System.Windows.Forms.Form;

namespace ZenneNia.Extentions.CalculateValue
{
    /// <summary>
    /// The calculator that keeps its formula with the browser's configuration: the formula (over the
    /// parameters offered, as [name]) starts from the one kept for the parameter; OK calculates it for
    /// each element. SelectedCalculatedValues are in the target parameter's internal units, in the
    /// order of ElementsAfterCalculation (the elements it gives a value for). With "keep formula"
    /// checked, FormulasForParameter holds the formula to keep (UpdateFormulas).
    /// </summary>
    public class CalculateValueWithFormulas : Form
    {
        public TextBox TextBoxParametersCalculateFormula;
        public CheckBox CheckBoxKeepFormula;
        public string PathForFormulaCheckFamily;
        public List<object> SelectedCalculatedValues = new List<object>();
        /// <summary>
        /// Entry i here belongs to SelectedCalculatedValues[i]; callers must use the two lists
        /// together.
        /// </summary>
        public List<Element> ElementsAfterCalculation = new List<Element>();
        public ParameterFormulas FormulasForParameter;
        public bool UpdateFormulas;

        private readonly List<Element> _elements;
        private readonly ParameterInfo _parameter;

        public CalculateValueWithFormulas(Document document, Dictionary<string, ParameterInfo> parameters, List<Element> elements, ParameterInfo parameter,
            ParameterFormulas formulas)
        {
            // A null element list becomes empty, so OK then succeeds with no values and shows no
            // warning.
            _elements = elements ?? new List<Element>();
            _parameter = parameter;
            Text = Localization.GetString("menuItemCalculateValue", "Calculate value") + " - " + parameter.Name;
            ClientSize = new System.Drawing.Size(420, 360);
            ShowIcon = false;
            StartPosition = FormStartPosition.CenterParent;
            ListBox listBoxParameters = new ListBox { Dock = DockStyle.Fill };
            // The dictionary's values are ignored; only the keys are listed, in alphabetical
            // order.
            listBoxParameters.Items.AddRange((parameters ?? new Dictionary<string, ParameterInfo>()).Keys.OrderBy(n => n).Cast<object>().ToArray());
            TextBoxParametersCalculateFormula = new TextBox { Dock = DockStyle.Top };
            // Only the text of the kept formula is loaded; its Parameter is not compared with
            // parameter.
            if (formulas != null && formulas.CurrentFormula != null)
                TextBoxParametersCalculateFormula.Text = formulas.CurrentFormula.formulaTXT;
            listBoxParameters.DoubleClick += (s, e) =>
            {
                if (listBoxParameters.SelectedItem != null)
                    TextBoxParametersCalculateFormula.SelectedText = "[" + listBoxParameters.SelectedItem + "]";
            };
            // The box is ticked whenever a formulas object is passed, even one whose
            // CurrentFormula is null.
            CheckBoxKeepFormula = new CheckBox { Text = Localization.GetString("checkBoxKeepFormula", "Keep the formula with the configuration"), AutoSize = true, Checked = formulas != null };
            Button ok = new Button { Text = Localization.GetString("buttonOK", "OK") };
            ok.Click += buttonOK_Click;
            Button cancel = new Button { Text = Localization.GetString("buttonCancel", "Cancel"), DialogResult = DialogResult.Cancel };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            // Added last to the RightToLeft flow, the check box sits leftmost, beside OK.
            buttons.Controls.Add(CheckBoxKeepFormula);
            Controls.Add(listBoxParameters);
            Controls.Add(TextBoxParametersCalculateFormula);
            Controls.Add(buttons);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // Each OK makes a new ParameterFormula, so the FormulasForParameter set below carries
            // the text as it is at that moment.
            ParameterFormula formula = new ParameterFormula { formulaTXT = TextBoxParametersCalculateFormula.Text };
            if (string.IsNullOrWhiteSpace(formula.formulaTXT))
            {
                MessageBox.Show(this, Localization.GetString("messageEnterFormula", "Enter a formula."), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            SelectedCalculatedValues = new List<object>();
            ElementsAfterCalculation = new List<Element>();
            foreach (Element element in _elements)
            {
                // The target is looked up on each element by name, on the instance or its type, so
                // storage type and display unit can differ from one element to the next.
                Parameter target = ParameterUtils.GetParameter_InstanceOrType(element, _parameter.Name);
                if (target == null)
                    continue;
                // Calculate evaluates one row from this element's own values and returns null on
                // any exception. A syntax error therefore shows up only as the warning below.
                object value = formula.Calculate(element, target.StorageType);
                if (value == null)
                    continue;
                if (target.StorageType == StorageType.Double)
                    value = MyUnit.CovertToAPI(Convert.ToDouble(value), target.DisplayUnitType);
                SelectedCalculatedValues.Add(value);
                ElementsAfterCalculation.Add(element);
            }
            // The warning appears only when no element gave a value. If 3 of 10 elements lack the
            // parameter, OK still closes with 7 values and their 7 elements.
            if (_elements.Count > 0 && ElementsAfterCalculation.Count == 0)
            {
                MessageBox.Show(this, Localization.GetString("messageFormulaNotCalculated", "The formula gives no value for these elements."), Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            // Both fields are set only on success. FormulasForParameter is set even with the box
            // unticked, and UpdateFormulas tells the caller whether to keep it.
            UpdateFormulas = CheckBoxKeepFormula.Checked;
            FormulasForParameter = new ParameterFormulas { Parameter = _parameter, CurrentFormula = formula };
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
