using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.WallBasedToFaceBased;

namespace ZenneNia.Extentions.Start
{
  /// <summary>
  /// Converts the family of the selected instance from wall-hosted to face-hosted.
  /// </summary>
  [Transaction(TransactionMode.Manual)]
  public class ConvertToFaceBasedCommand : IExternalCommand
  {
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
      UIDocument uiDocument = commandData.Application.ActiveUIDocument;
      Document document = uiDocument.Document;
      FamilyInstance instance = uiDocument.Selection.GetElementIds().Select(document.GetElement).OfType<FamilyInstance>().FirstOrDefault();
      if (instance == null)
      {
        message = "Select an instance of the family to convert.";
        return Result.Failed;
      }
      using (Transaction transaction = new Transaction(document, "Convert to face-based"))
      {
        transaction.Start();
        WallBasedToFaceBased.WallBasedToFaceBased.ConvertToFaceBased(document, instance.Symbol.Family);
        transaction.Commit();
      }
      return Result.Succeeded;
    }
  }
}
