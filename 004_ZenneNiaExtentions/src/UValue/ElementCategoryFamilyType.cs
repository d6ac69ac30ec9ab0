/*
 * Plain holder for one category, family and type name triple. ModifyForm compares grid rows
 * against a list of these, ignoring case, to choose which rows to highlight.
 */
namespace ZenneNia.Extentions.UValue
{
    public class ElementCategoryFamilyType
    {
        public string familyName;
        public string familyType;
        public string elementCategory;

        public ElementCategoryFamilyType(string categoryName, string familyName, string familyType)
        {
            this.elementCategory = categoryName;
            this.familyName = familyName;
            this.familyType = familyType;
        }

    }
}
