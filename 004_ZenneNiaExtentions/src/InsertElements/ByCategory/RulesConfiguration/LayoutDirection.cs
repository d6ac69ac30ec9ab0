namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    /// <summary>
    /// The direction elements are laid out in; the grid offers Clockwise and Counterclockwise,
    /// which the placement rules read as ByClockwise and ByCounterclockwise.
    /// </summary>
    public enum LayoutDirection
    {
        Clockwise = 0,
        Counterclockwise = 1,
        ByClockwise = Clockwise,
        ByCounterclockwise = Counterclockwise,
        BySameSide = 2,
        ByOppositeSide = 3,
        Up = 4,
        Down = 5,
        Left = 6,
        Backword = 7
    }
}
