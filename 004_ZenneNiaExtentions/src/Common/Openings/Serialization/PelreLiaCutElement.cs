using ZenneNia.Extentions.CutOpening.PersistenceData;

namespace ZenneNia.Extentions.Common.Openings.Serialization
{
    /// <summary>
    /// One element of an opening pair, known by its id, unique id and category: the form of its section and of the opening cut for
    /// it, its section sizes, the sizes the opening was given and the offset added around it.
    /// </summary>
    public class PelreLiaCutElement
    {
        public int Id = -1;
        /// <summary>The unique id kept with the pair.</summary>
        public string GUID;
        /// <summary>The unique id of the element found in the model.</summary>
        public string uId;
        public CategoryInfo Category;
        /// <summary>The category name the interference report gives.</summary>
        public string CutCategoryName;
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
