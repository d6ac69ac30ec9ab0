using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementExtentions
{
    /// <summary>The entries of a document's links.</summary>
    public partial class DocumentInfo
    {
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
    }
}
