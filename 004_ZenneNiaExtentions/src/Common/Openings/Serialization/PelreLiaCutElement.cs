namespace ZenneNia.Extentions.Common.Openings.Serialization
{
    /// <summary>
    /// The cutting element of an opening pair: the form of its section and of the opening cut for
    /// it, its section sizes, the sizes the opening was given and the offset added around it.
    /// </summary>
    public class PelreLiaCutElement
    {
        /// <summary>The form of the element's section.</summary>
        public CORvtCutElementForm ElementForm;
        /// <summary>The form of the opening inserted for the element.</summary>
        public CORvtCutElementForm CurrentElementForm;
        public PelreLiaOpeningDimentions Dimentions;
        public PelreLiaOpeningDimentions InsertedDimentions;
        /// <summary>The gap between the element and the opening's edge (feet).</summary>
        public double Offset;
    }
}
