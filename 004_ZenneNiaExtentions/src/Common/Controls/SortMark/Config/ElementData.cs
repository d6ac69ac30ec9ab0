/*
 * Plain holder that pairs a Revit element with an SMmark string and an ElementUID string.
 */
using Autodesk.Revit.DB;


namespace ZenneNia.Extentions.Common.Controls.SortMark.Config
{
    public class ElementData
    {
        public Element Element;
        public string SMmark;
        public string ElementUID;
    }
}
