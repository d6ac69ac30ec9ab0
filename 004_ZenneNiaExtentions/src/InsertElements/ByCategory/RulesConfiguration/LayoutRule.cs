namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    /// <summary>
    /// How elements are spread along a line: at a fixed distance (LayoutRuleValue is a length) or
    /// in a fixed number (LayoutRuleValue is a count). The placement rules name the same rules
    /// SegmentLength/Spacing and NumberOfElement/Number.
    /// </summary>
    public enum LayoutRule
    {
        Single = 0,
        FixedDistance = 1,
        FixedNumber = 2,
        AutoDistribute = 3,
        SegmentLength = FixedDistance,
        Spacing = FixedDistance,
        NumberOfElement = FixedNumber,
        Number = FixedNumber
    }
}
