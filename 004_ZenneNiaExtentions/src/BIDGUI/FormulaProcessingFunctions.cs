using System.Collections.Generic;
using System.Linq;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.BIDGUI
{
    /// <summary>
    /// The formulas the BID browser computes its columns with.
    /// </summary>
    public static class FormulaProcessingFunctions
    {
        /// <summary>
        /// The formulas of the column's parameter when one of them is set to compute it (it has formula
        /// text); null for a column that is typed in.
        /// </summary>
        public static ParameterFormulas GetFormulaProperty(string parameterName, IEnumerable<ParameterFormulas> parameterFormulas)
        {
            if (string.IsNullOrEmpty(parameterName) || parameterFormulas == null)
                return null;
            return parameterFormulas.FirstOrDefault(f => f != null && f.Parameter != null && f.CurrentFormula != null
                && !string.IsNullOrWhiteSpace(f.CurrentFormula.formulaTXT)
                && ParameterInfo.GetParameterInfoName(f.Parameter) == parameterName);
        }
    }
}
