/*
 * Carries a field name and its value, with an optional caption, as one mutable data object.
 */
namespace ZenneNia.Extentions.Common.Controls
{
    public class BidBrowserTreeViewTag
    {
        public string FieldName;
        public object FieldValue;
        public string Caption;

        public BidBrowserTreeViewTag()
        {
            
        }

        /// <summary>
        /// Caption defaults to null when the argument is omitted.
        /// </summary>
        public BidBrowserTreeViewTag(string fieldName, object fieldValue, string caption = null)
        {
            FieldName = fieldName;
            FieldValue = fieldValue;
            Caption = caption;
        }
    }
}
