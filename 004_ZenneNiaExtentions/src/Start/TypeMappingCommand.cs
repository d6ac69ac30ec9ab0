using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.MappingUtilities;
using ZenneNia.Extentions.MappingUtilities.Persistance;

namespace ZenneNia.Extentions.Start
{
    /// <summary>
    /// The types of ducts, pipes, cable trays and conduits, each mapped to the opening type
    /// (generic model) that is cut for it; the mapping is kept on Project Information and shown again
    /// next time.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class TypeMappingCommand : IExternalCommand
    {
        public const string OpeningTypeColumn = "Opening Type";

        private static readonly BuiltInCategory[] RunCategories =
        {
            BuiltInCategory.OST_DuctCurves, BuiltInCategory.OST_PipeCurves, BuiltInCategory.OST_CableTray, BuiltInCategory.OST_Conduit
        };

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIApplication uiApp = commandData.Application;
            Document document = uiApp.ActiveUIDocument.Document;
            List<ElementInfoCS> runTypes = RunCategories
                .SelectMany(category => new FilteredElementCollector(document).OfCategory(category).WhereElementIsElementType().ToElements())
                .Select(type => new ElementInfoCS(type)).ToList();
            List<ElementInfoCS> openingTypes = new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_GenericModel)
                .OfClass(typeof(FamilySymbol)).ToElements().Select(type => new ElementInfoCS(type)).ToList();
            if (runTypes.Count == 0 || openingTypes.Count == 0)
            {
                message = Localization.GetString("messageNoTypesToMap", "The model has no duct, pipe, cable tray or conduit types, or no opening types.");
                return Result.Cancelled;
            }

            MappingManager manager = new MappingManager(uiApp)
            {
                AllElements = runTypes,
                InitialElements = new HashSet<ElementInfoCS>(),
                AllDocuments = new List<Document> { document },
                PredefinedCategories = new HashSet<int>(runTypes.Select(type => type.Element.Category.Id.IntegerValue)),
                DefaulGroupingFields = new List<string> { Common.Controls.GlobalConstantsBid.ParameterName_Category, Common.Controls.GlobalConstantsBid.ParameterName_Family, TelveTor.Global.GlobalConstants.ParameterName_Type },
                EnableMultipleCategories = true,
                mappingColumnData = new List<MappingColumnData>
                {
                    new MappingColumnData(new DataColumn(OpeningTypeColumn, typeof(object)), MappingElementInfo.CreateMappingElementsInfo(openingTypes))
                },
                File_SelectedParametersFile = "sp_TypeMapping.xml"
            };
            // The dialog writes the mapping on OK into the transaction its caller holds.
            using (Transaction transaction = new Transaction(document, Localization.GetString("commandTypeMapping", "Type mapping")))
            {
                transaction.Start();
                if (manager.ShowMappingForm(Localization.GetString("commandTypeMapping", "Type mapping")) != DialogResult.OK)
                {
                    transaction.RollBack();
                    return Result.Cancelled;
                }
                transaction.Commit();
            }
            return Result.Succeeded;
        }
    }
}
