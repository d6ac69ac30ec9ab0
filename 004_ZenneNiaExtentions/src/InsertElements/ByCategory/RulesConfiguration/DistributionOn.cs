namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    /// <summary>
    /// What elements are distributed on. The rules grid offers 10 to 14 for a distribution by
    /// line and 20 to 24 for one by perimeter or point.
    /// </summary>
    public enum DistributionOn
    {
        XAxis = 10,
        YAxis = 11,
        ZAxis = 12,
        WallAndSEofElements = 13,
        XYPlan = 20,
        XZPlan = 21,
        YZPlan = 22,
        RoomPerimeter = 23,
        RoomWalls = 24
    }
}
