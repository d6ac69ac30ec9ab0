namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    /// <summary>
    /// How elements are spread along a line: at a fixed distance (LayoutRuleValue is a length) or
    /// in a fixed number (LayoutRuleValue is a count). The placement rules name the same rules
    /// SegmentLength/Spacing and NumberOfElement/Number. A rule that names none (the default) is at
    /// a fixed distance, the first the rules grid offers; Single is one centred element.
    /// </summary>
    public enum LayoutRule
    {
        FixedDistance = 0,
        FixedNumber = 1,
        AutoDistribute = 2,
        Single = 3,
        SegmentLength = FixedDistance,
        Spacing = FixedDistance,
        NumberOfElement = FixedNumber,
        Number = FixedNumber
    }
}
