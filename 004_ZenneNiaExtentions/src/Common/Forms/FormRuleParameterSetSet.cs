/*
 * Shows each rule parameter set of a configuration on its own tab by putting a borderless rule
 * parameter form, filled to the tab, inside each page. The embedded forms are kept in the order of
 * the sets, so RefreshSets can write every tab's grid values back into its set; it does not save
 * the sets.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;

namespace ZenneNia.Extentions.Common.Forms
{
    /// <summary>
    /// The sets of a named rule configuration, each set's grid on its own tab.
    /// </summary>
    public class FormRuleParameterSetSet : Form
    {
        public RuleParameterSetSet RuleParameterSetSet;
        /// <summary>
        /// The embedded forms, one per set in the configuration's order, kept so RefreshSets can
        /// reach them past the tab pages.
        /// </summary>
        private readonly List<FormRuleParameters> _setForms = new List<FormRuleParameters>();

        public FormRuleParameterSetSet(RuleParameterSetSet ruleParameterSetSet, Document document)
        {
            RuleParameterSetSet = ruleParameterSetSet;
            Text = ruleParameterSetSet.Name;
            TabControl tabs = new TabControl { Dock = DockStyle.Fill };
            foreach (RuleParameterSet set in ruleParameterSetSet.RuleParameterSets)
            {
                // TopLevel false is what lets a Form be added as a child control, and Visible true
                // makes it show inside the page.
                FormRuleParameters setForm = new FormRuleParameters(set, null, true, document) { TopLevel = false, FormBorderStyle = FormBorderStyle.None, Dock = DockStyle.Fill, Visible = true };
                // The tab title is the set's serialization name.
                TabPage page = new TabPage(set.SerializationName);
                page.Controls.Add(setForm);
                tabs.TabPages.Add(page);
                _setForms.Add(setForm);
            }
            Controls.Add(tabs);
        }

        /// <summary>Takes the values of every tab's grid into its set.</summary>
        public void RefreshSets()
        {
            foreach (FormRuleParameters setForm in _setForms)
                setForm.RefreshParameterSet();
        }
    }
}
