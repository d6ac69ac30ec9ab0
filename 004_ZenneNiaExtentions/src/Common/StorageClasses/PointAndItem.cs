/*
 * Generic holder pairing an XYZ point with one item of type T, both replaceable after construction
 * through plain get/set properties.
 */
namespace ZenneNia.Extentions.Common.StorageClasses
{
    using Autodesk.Revit.DB;

    /// <summary>
    /// stores intersection point and corresponding element 
    /// </summary>
    public class PointAndItem<T>
    {
        private XYZ point;

        private T item;

        public XYZ Point
        {
            get { return point; }
            set { point = value; }
        }
        public T Item
        {
            get { return item; }
            set { item = value; }
        }

        public PointAndItem(XYZ point, T item)
        {
            this.point = point;
            this.item = item;
        }
    }
}
