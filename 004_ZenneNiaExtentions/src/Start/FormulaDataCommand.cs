using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.Common.FormulaCalculator;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Start
{
    /// <summary>
    /// Recalculates, for the selected elements, every parameter that the formula definitions of
    /// the project's calculation standard name, from each element's stored formula and values.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class FormulaDataCommand : IExternalCommand
    {
        public const string DefinitionsFileName = "FormulaCalculator.xml";

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIDocument uiDocument = commandData.Application.ActiveUIDocument;
            Document document = uiDocument.Document;
            List<Element> selected = uiDocument.Selection.GetElementIds().Select(document.GetElement).Where(e => e != null).ToList();
            ProgramData.LibraryPath = AddinSettings.LibraryPath;
            string definitions = ProgramData.GetFullPath(typeof(FormulaData).Assembly, document, DefinitionsFileName);
            FormulaCalculator calculator = File.Exists(definitions)
                ? TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(typeof(FormulaCalculator), definitions, false) as FormulaCalculator : null;
            if (selected.Count == 0 || calculator == null)
            {
                message = selected.Count == 0 ? "Select the elements to recalculate." : "The formula definitions " + definitions + " could not be read.";
                return Result.Failed;
            }

            using (Transaction transaction = new Transaction(document, "Recalculate formulas"))
            {
                transaction.Start();
                foreach (string parameterName in calculator.FormulaDataList.Select(f => f.ParameterName).Distinct())
                    FormulaData.Calculate(typeof(FormulaData).Assembly, document, DefinitionsFileName, parameterName, selected);
                transaction.Commit();
            }
            return Result.Succeeded;
        }
    }
}
