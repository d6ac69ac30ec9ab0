namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// An opening's record as the openings browser keeps it beside the opening's row (the
    /// additional-info table and the tree's "New Opening" nodes); the program's records are the
    /// element pairs (ElementPair).
    /// </summary>
    public class OpeningInfo
    {
    }
}
