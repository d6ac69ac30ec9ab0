using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.CalculateValue
{
    /// <summary>The formula kept for a parameter of a browser configuration.</summary>
    public class ParameterFormulas
    {
        public ParameterInfo Parameter;
        public ParameterFormula CurrentFormula;
    }

    /// <summary>A formula over an element's parameters ([name], values as the user sees them), giving the value of another parameter.</summary>
    public class ParameterFormula
    {
        public string formulaTXT;

        /// <summary>The formula's value for the element (display units), null when it does not calculate.</summary>
        public object Calculate(Element element, StorageType storageType)
        {
            List<string> names = Regex.Matches(formulaTXT ?? "", @"\[([^\]]+)\]").Cast<Match>().Select(m => m.Groups[1].Value).Distinct().ToList();
            List<List<object>> values = names.Select(n => new List<object> { ElementsToDataTable.GetValue(ParameterUtils.GetParameter_InstanceOrType(element, n)) }).ToList();
            try
            {
                return CalculateValue.Evaluate(formulaTXT, names, values, storageType).FirstOrDefault();
            }
            catch (System.Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Writes the formula's value of each element into its parameter; a modeless host gets a
        /// transaction here. The check family is not used: a formula that does not calculate writes nothing.
        /// </summary>
        public void CalculateFormulaForElements(Document document, List<Element> elements, ParameterInfo parameter, string formulaCheckFamily, bool modeless)
        {
            Transaction transaction = null;
            if (modeless)
            {
                transaction = new Transaction(document, parameter.Name);
                transaction.Start();
            }
            foreach (Element element in elements)
            {
                Parameter target = ParameterUtils.GetParameter_InstanceOrType(element, parameter.Name);
                if (target == null)
                    continue;
                object value = Calculate(element, target.StorageType);
                if (value != null)
                    ParameterUtils.SetParameterValueNonApi(document, target, value);
            }
            if (transaction != null)
                transaction.Commit();
        }
    }

    /// <summary>The formulas of a browser configuration, kept beside its selected-parameters file.</summary>
    public class FormulasContainer
    {
        public List<ParameterFormulas> Formulas = new List<ParameterFormulas>();
        public bool automaticRecalculateOnLoad;

        public static FormulasContainer OpenFormulas(string fullFileName)
        {
            FormulasContainer container = null;
            if (File.Exists(fullFileName))
                container = ApplicationData.DeserializeXmlFromPath(typeof(FormulasContainer), fullFileName) as FormulasContainer;
            return container ?? new FormulasContainer();
        }

        public ParameterFormulas GetFormulasForParameter(ParameterInfo parameter)
        {
            return Formulas.FirstOrDefault(f => f.Parameter != null && f.Parameter.Name == parameter.Name);
        }

        public void AddUpdateFormula(ParameterFormulas formulas)
        {
            if (formulas == null || formulas.Parameter == null)
                return;
            Formulas.RemoveAll(f => f.Parameter != null && f.Parameter.Name == formulas.Parameter.Name);
            Formulas.Add(formulas);
        }
    }
}
