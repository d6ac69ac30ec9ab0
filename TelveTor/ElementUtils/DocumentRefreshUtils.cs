using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace TelveTor.ElementUtils
{
    /// <summary>Regeneration of a document being changed, and redrawing of the active view.</summary>
    public static class DocumentRefreshUtils
    {
        /// <summary>Regenerates the document when it is being changed (inside a transaction); otherwise there is nothing to update.</summary>
        public static void RegenerateDocument(this Document document)
        {
            if (document != null && document.IsModifiable) document.Regenerate();
        }

        public static void RegenerateDocument(UIApplication application)
        {
            if (application != null && application.ActiveUIDocument != null) RegenerateDocument(application.ActiveUIDocument.Document);
        }

        public static void RegenerateWithRefreshActiveView(Document document)
        {
            if (document != null) RegenerateWithRefreshActiveView(new UIDocument(document));
        }

        public static void RegenerateWithRefreshActiveView(UIApplication application)
        {
            if (application != null) RegenerateWithRefreshActiveView(application.ActiveUIDocument);
        }

        public static void RegenerateWithRefreshActiveView(UIDocument document)
        {
            if (document == null) return;
            RegenerateDocument(document.Document);
            document.RefreshActiveView();
        }
    }
}
