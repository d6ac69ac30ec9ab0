/*
 * Origins of a normative data item, numbered 1 to 5, with Undefined at 0 so an unset value reads
 * as Undefined.
 */
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.Common.StorageClasses;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.FormulaCalculator
{
    /// <summary>
    /// Source of used normative data item
    /// </summary>
    public enum NormativeDataItemSource
    {
        Project = 1,
        Element = 2,
        Calculated = 3,
        Normative = 4,
        Constant = 5,
        Undefined = 0
    }
}
