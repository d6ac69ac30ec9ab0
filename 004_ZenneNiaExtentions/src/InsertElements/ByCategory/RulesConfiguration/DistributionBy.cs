namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    public enum DistributionBy
    {
        Line = 0,
        Perimeter = 1,
        Point = 2,
        Distance = 3,
        Numbers = 4,
        NumberOfElementInEveryPartOF = 5
    }
}
