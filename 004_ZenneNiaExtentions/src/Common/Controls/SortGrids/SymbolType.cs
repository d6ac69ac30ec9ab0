/*
 * Symbol classes numbered 0 to 3, with Undefined as the default zero.
 */
namespace ZenneNia.Extentions.Common.Controls.SortGrids
{
    public enum SymbolType
    {
        Undefined = 0,
        Numeric = 1,
        Lower = 2,
        Upper = 3
    }
}
