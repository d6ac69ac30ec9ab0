using System.Collections.Generic;

namespace ZenneNia.Extentions.Common.FormulaCalculator
{
    /// <summary>
    /// The formula definitions of a normative (an XML file): for each calculated parameter, the
    /// parameter that keeps each element's formula and normative values.
    /// </summary>
    public class FormulaCalculator
    {
        public List<FormulaData> FormulaDataList = new List<FormulaData>();
    }
}
