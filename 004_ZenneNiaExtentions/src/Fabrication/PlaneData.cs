using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Fabrication
{
    /// <summary>
    /// Points of an element's geometry gathered by the plane (end face) they lie on: item 0 and
    /// item 1 are the two ends of a straight element.
    /// </summary>
    public class PlaneData
    {
        public List<PlaneDataItem> Items = new List<PlaneDataItem>();

        /// <summary>Adds the point to the item of that index (made, with its plane, on first use).</summary>
        public void AddItem(int index, Plane plane, XYZ point)
        {
            PlaneDataItem item = Items.FirstOrDefault(i => i.Index == index);
            if (item == null)
            {
                item = new PlaneDataItem { Index = index, Plane = plane };
                Items.Add(item);
                Items.Sort((a, b) => a.Index.CompareTo(b.Index));
            }
            item.Points.Add(point);
        }

        /// <summary>The centre of each item's distinct points, in item order.</summary>
        public List<XYZ> GetMidlePoints()
        {
            var result = new List<XYZ>();
            foreach (PlaneDataItem item in Items)
            {
                var distinct = new List<XYZ>();
                foreach (XYZ p in item.Points)
                    if (!distinct.Any(d => d.IsAlmostEqualTo(p, 0.001)))
                        distinct.Add(p);
                XYZ sum = XYZ.Zero;
                foreach (XYZ p in distinct)
                    sum += p;
                result.Add(sum / distinct.Count);
            }
            return result;
        }
    }

    public class PlaneDataItem
    {
        public int Index;
        public Plane Plane;
        public List<XYZ> Points = new List<XYZ>();
    }
}
