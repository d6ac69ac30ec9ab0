using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// A document seen from the open (main) document: the main document itself (instance null) or a
    /// linked model with the link instance that places it.
    /// </summary>
    public partial class DocumentInfo
    {
        public Document document;
        public Instance instance;
        public string documentTitle;

        public DocumentInfo(Document document, Instance instance)
        {
            this.document = document;
            this.instance = instance;
            documentTitle = document == null ? null : document.Title;
        }

        /// <summary>The link that holds this one, for a link of a linked model.</summary>
        private DocumentInfo nestedParent;

        /// <summary>From this document's coordinates to the main document's.</summary>
        private Transform Transform
        {
            get
            {
                Transform own = instance == null ? Transform.Identity : instance.GetTotalTransform();
                return nestedParent == null ? own : nestedParent.Transform.Multiply(own);
            }
        }

        /// <summary>A point of the main document in the coordinates of this document.</summary>
        public XYZ OfPointInInstance(XYZ point)
        {
            return Transform.Inverse.OfPoint(point);
        }

        public XYZ OfVectorInInstance(XYZ vector)
        {
            return Transform.Inverse.OfVector(vector);
        }

        /// <summary>A point of this document in the coordinates of the main document.</summary>
        public XYZ OfPointInMainDocument(XYZ point)
        {
            return Transform.OfPoint(point);
        }

        /// <summary>The entry of the element's document, or null.</summary>
        public static DocumentInfo GetLinkedDocument(List<DocumentInfo> documentsInfo, Element element)
        {
            if (documentsInfo == null || element == null) return null;
            return documentsInfo.FirstOrDefault(d => d.document != null && d.document.Equals(element.Document));
        }

        /// <summary>The entry whose link instance has the unique id, or null.</summary>
        public static DocumentInfo GetLinkedDocument(List<DocumentInfo> documentsInfo, string instanceUniqueId)
        {
            if (documentsInfo == null || instanceUniqueId == null) return null;
            return documentsInfo.FirstOrDefault(d => d.instance != null && d.instance.UniqueId == instanceUniqueId);
        }

        /// <summary>The element's location point in main-document coordinates (it may stand in a linked model).</summary>
        public static XYZ GetLocationPointPoint(Element element, List<DocumentInfo> documentsInfo)
        {
            XYZ point = element.GetLocationPointPoint();
            if (point == null) return null;
            DocumentInfo info = GetLinkedDocument(documentsInfo, element);
            return info == null ? point : info.OfPointInMainDocument(point);
        }
    }
}
