namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    /// <summary>
    /// How elements are distributed. The rules grid offers Line, Perimeter and Point, each with its
    /// own DistributionOn values (10 to 14 for a line, 20 to 24 otherwise); the rule for elements in
    /// walls reads them as Distance (along a wall and the ends of elements, 13), the number in every
    /// part of the room perimeter (23) and Numbers (on the room walls, 24).
    /// </summary>
    public enum DistributionBy
    {
        Line = 0,
        Perimeter = 1,
        Point = 2,
        Distance = Line,
        NumberOfElementInEveryPartOF = Perimeter,
        Numbers = Point
    }
}
