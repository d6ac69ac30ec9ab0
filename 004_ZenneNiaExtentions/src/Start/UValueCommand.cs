using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.UValue;

namespace ZenneNia.Extentions.Start
{
    /// <summary>
    /// The U-value browser on the types of the selected elements (on the types of the categories
    /// chosen in its category picker when nothing is selected), grouped by category, family and type.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class UValueCommand : IExternalCommand
    {
        public const string SelectedParametersFileName = "sp_UValue.xml";

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIApplication uiApp = commandData.Application;
            Document document = uiApp.ActiveUIDocument.Document;
            List<Document> documents = DocumentUtils.GetAllDocuments(document);
            List<ElementInfoCS> types = new List<ElementInfoCS>();
            foreach (ElementId id in uiApp.ActiveUIDocument.Selection.GetElementIds())
            {
                Element element = document.GetElement(id);
                Element type = element is ElementType ? element : element == null ? null : document.GetElement(element.GetTypeId());
                if (type != null && !types.Any(t => t.Id == type.Id.IntegerValue))
                    types.Add(new ElementInfoCS(type, documents, true, null));
            }
            using (Transaction transaction = new Transaction(document, "U-value"))
            {
                transaction.Start();
                using (ModifyForm form = new ModifyForm(uiApp, documents, types, new HashSet<ElementInfoCS>(), SelectedParametersFileName))
                {
                    if (form.ShowDialog(uiApp, documents, types, new HashSet<ElementInfoCS>()) != DialogResult.OK)
                    {
                        transaction.RollBack();
                        return Result.Cancelled;
                    }
                }
                transaction.Commit();
            }
            return Result.Succeeded;
        }
    }
}
