using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Normatives
{
    /// <summary>
    /// The normative parameters of the project's calculation standard: the definitions, named with
    /// a prefix, in the shared parameter files (*.txt) of the standard's folder in the library,
    /// bound to a category's elements.
    /// </summary>
    public class NormativeData
    {
        private readonly UIApplication _uiApp;
        private readonly string _libraryLocation;

        /// <summary>The category the parameters are bound to.</summary>
        public int CategoryId;

        /// <summary>The elements the parameters are made for.</summary>
        public List<Element> Elements;

        /// <param name="standard">The calculation standard's folder name; null: the project's (asked for when it has none).</param>
        public NormativeData(UIApplication uiApp, string libraryLocation, string standard)
        {
            _uiApp = uiApp;
            _libraryLocation = libraryLocation;
            Standard = standard;
        }

        public string Standard { get; private set; }

        /// <summary>
        /// Binds the normative parameters named with the prefix to the category, in the caller's
        /// transaction; Cancelled without a standard, Failed when the standard has none.
        /// </summary>
        public Result ManageData(string prefix, string action)
        {
            Document document = _uiApp.ActiveUIDocument.Document;
            string normatives = CalculationStandard.GetNormativeLibraryPath(_libraryLocation);
            if (string.IsNullOrWhiteSpace(Standard))
                Standard = CalculationStandard.GetDirectory(document, normatives, true, true);
            if (string.IsNullOrWhiteSpace(Standard))
                return Result.Cancelled;
            string folder = Path.Combine(normatives, Standard);
            Category category = CategoryUtils.GetCategory(document, CategoryId);
            string[] files = Directory.Exists(folder) ? Directory.GetFiles(folder, "*.txt") : new string[0];
            bool bound = false;
            string original = document.Application.SharedParametersFilename;
            try
            {
                foreach (string file in files)
                {
                    document.Application.SharedParametersFilename = file;
                    DefinitionFile definitionFile = document.Application.OpenSharedParameterFile();
                    if (definitionFile == null)
                        continue;
                    foreach (DefinitionGroup group in definitionFile.Groups)
                    {
                        CategorySet categories = new CategorySet();
                        categories.Insert(category);
                        Dictionary<string, SharedParameters.Definition> definitions = group.Definitions.Cast<Definition>()
                            .Where(d => d.Name.StartsWith(prefix))
                            .ToDictionary(d => d.Name, d => new SharedParameters.Definition(d.Name, d.ParameterType, categories, true));
                        if (definitions.Count == 0)
                            continue;
                        SharedParameters.CreateSharedParametersNew(document, file, group.Name, definitions);
                        bound = true;
                    }
                }
            }
            finally
            {
                document.Application.SharedParametersFilename = original;
            }
            if (!bound)
            {
                MessageBoxUtilities.ShowText(string.Format(Localization.GetString("messageNoNormativeParameters"), action + ": " + Standard), MessageBoxIcon.Exclamation);
                return Result.Failed;
            }
            return Result.Succeeded;
        }
    }
}
