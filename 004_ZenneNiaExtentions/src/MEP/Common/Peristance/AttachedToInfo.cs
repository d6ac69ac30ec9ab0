/*
 * Records what a hanger is attached to: the target's category, unique id, connection type, and
 * whether it sits in a linked document.
 */
namespace ZenneNia.Extentions.MEP.Common.Peristance
{
    public class AttachedToInfo
    {


        private Autodesk.Revit.DB.BuiltInCategory _bic = Autodesk.Revit.DB.BuiltInCategory.INVALID;
        public Autodesk.Revit.DB.BuiltInCategory Bic { get { return _bic; } set { _bic = value; } }
        public string ConnectionType { get; set; }
        public string UID { get; set; }
        public bool InLinkedDocuments { get; set; }

}
}
