/*
 * Wall calculation methods numbered 1 to 3; no member has 0.
 */
namespace ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
{
    public enum WallCalculationMetod
    {
        Room = 1,
        LessWall = 2,
        CeilingHeight = 3
    }
}
