namespace ZenneNia.Extentions.Common.Openings.Serialization
{
    /// <summary>
    /// An opening inserted for a pair, known by its element id.
    /// </summary>
    public class PelreLia_CutOut
    {
        public int Id = -1;
    }
}
