/*
 * Load options where Undefined is the default zero and Partial is 1.
 */
namespace ZenneNia.Extentions.Common.Enums
{
    public enum Modify2LoadOptions
    {
        Partial = 1,
        Undefined = 0
    }
}
