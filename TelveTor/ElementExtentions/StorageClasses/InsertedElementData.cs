using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace TelveTor.ElementExtentions.StorageClasses
{
    /// <summary>The instances an insert rule placed, each with the element it was placed for.</summary>
    public class InsertedElementData
    {
        private readonly List<InsertedElementDataItem> _items = new List<InsertedElementDataItem>();

        public List<InsertedElementDataItem> Items
        {
            get { return _items; }
        }

        public InsertedElementDataItem AddItem(Element relatedElement, FamilyInstance insertedElement)
        {
            InsertedElementDataItem item = new InsertedElementDataItem { RelatedElement = relatedElement, InsertedElement = insertedElement };
            _items.Add(item);
            return item;
        }
    }

    public class InsertedElementDataItem
    {
        public Element RelatedElement { get; set; }
        public FamilyInstance InsertedElement { get; set; }
        /// <summary>The connectors the inserted fitting was joined to, when it joins MEP curves.</summary>
        public List<Connector> Connectors { get; set; }
    }
}
