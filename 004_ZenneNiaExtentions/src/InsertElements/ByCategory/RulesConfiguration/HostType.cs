namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    /// <summary>
    /// How an inserted family is hosted. The rules grid offers the *Based values of the family's
    /// hosting; the placement rules name the same hostings LocationPoint, Line, Face, Wall, Ceiling
    /// (and By*, Point, Place). Spatial is the point-based hosting as the under-window rules name it: a
    /// level-based family, placed in the window's room.
    /// </summary>
    public enum HostType
    {
        Undefined = 0,
        PointBased = 1,
        LineBased = 2,
        FaceBased = 3,
        CeilingBased = 4,
        WallBased = 5,
        FloorBased = 6,
        RoofBased = 7,
        AreaPlan = 8,
        Element = 9,
        ReferenceInView = 10,
        Room = 11,

        LocationPoint = PointBased,
        Point = PointBased,
        ByPoint = PointBased,
        Place = PointBased,
        Spatial = PointBased,
        Line = LineBased,
        ByLine = LineBased,
        Face = FaceBased,
        ByFace = FaceBased,
        Ceiling = CeilingBased,
        Wall = WallBased,
        ByWall = WallBased
    }
}
