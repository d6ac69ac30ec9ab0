/*
 * Shapes where Undefined is 0 and None is a separate value, -1.
 */
namespace ZenneNia.Extentions.Common.StorageClasses
{
    public enum Shape
    {
        Rectangular = 1,
        Round = 2,
        Oval = 3,
        Undefined = 0,
        None = -1
    }
}
