using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// A document seen from the open (main) document: the main document itself (instance null) or a
    /// linked model with the link instance that places it.
    /// </summary>
    public class DocumentInfo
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

        /// <summary>One entry per loaded link instance of the document (of the given documents only, when given).</summary>
        public static List<DocumentInfo> GetLinkedDocumentsInformation(Document document, List<Document> documents = null)
        {
            List<DocumentInfo> result = new List<DocumentInfo>();
            foreach (RevitLinkInstance link in new FilteredElementCollector(document).OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>())
            {
                Document linked = link.GetLinkDocument();
                if (linked == null || (documents != null && !documents.Any(d => d.Equals(linked)))) continue;
                result.Add(new DocumentInfo(linked, link));
            }
            return result;
        }

        /// <summary>
        /// The main document followed by its links (when includeLinks), leaving out links hidden in the
        /// active view when visibleOnly; includeNested adds the links of the linked models.
        /// </summary>
        public static List<DocumentInfo> GetAllDocumentsInformation(Document document, bool visibleOnly, bool includeNested, bool includeLinks)
        {
            List<DocumentInfo> result = new List<DocumentInfo> { new DocumentInfo(document, null) };
            if (!includeLinks) return result;
            View view = document.ActiveView;
            foreach (DocumentInfo info in GetLinkedDocumentsInformation(document))
            {
                if (visibleOnly && view != null && info.instance.IsHidden(view)) continue;
                result.Add(info);
                if (!includeNested) continue;
                foreach (DocumentInfo nested in GetLinkedDocumentsInformation(info.document))
                    result.Add(new DocumentInfo(nested.document, nested.instance) { nestedParent = info });
            }
            return result;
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
