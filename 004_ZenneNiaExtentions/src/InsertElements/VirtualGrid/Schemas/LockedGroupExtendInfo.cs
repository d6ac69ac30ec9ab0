namespace ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas
{
    /// <summary>
    /// The extended data of a locked grid group, kept with each member's grid data (XML). The grid
    /// members are placed with none: the class has no values of its own yet.
    /// </summary>
    public class LockedGroupExtendInfo
    {
    }
}
