using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    /// <summary>The documents of a document's links.</summary>
    public static partial class DocumentUtils
    {
        /// <summary>The document followed by the documents of its links (without them when includeLinked is false).</summary>
        public static List<Document> GetAllDocuments(this Document document, bool includeLinked = true)
        {
            List<Document> result = new List<Document> { document };
            if (includeLinked) result.AddRange(GetLinkedDocuments(document));
            return result;
        }

        public static List<Document> GetLinkedDocuments(Document document)
        {
            return GetLinkedDocumentsFromLinkElements(new FilteredElementCollector(document).OfClass(typeof(RevitLinkInstance)).ToElements(), document);
        }

        /// <summary>The loaded documents of the link instances, each once, never document itself.</summary>
        public static List<Document> GetLinkedDocumentsFromLinkElements(IList<Element> links, Document document)
        {
            List<Document> result = new List<Document>();
            foreach (RevitLinkInstance link in links.OfType<RevitLinkInstance>())
            {
                Document linked = link.GetLinkDocument();
                if (linked != null && !linked.Equals(document) && !result.Any(d => d.Equals(linked))) result.Add(linked);
            }
            return result;
        }
    }
}
