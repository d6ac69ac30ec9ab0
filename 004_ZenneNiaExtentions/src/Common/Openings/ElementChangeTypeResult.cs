namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// Enum encapsulating insert or update result handling when using transactions.
    /// </summary>
    public enum ElementChangeTypeResult
    {
        /// <summary>
        /// None, the zero value, means no insert or update took place.
        /// </summary>
        None = 0,
        Inserted = 1,
        Updated = 2
    }
}
