using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using TelveTor.Global;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;

namespace ZenneNia.Extentions.BID.AnalyzeQuantities
{
    /// <summary>
    /// Analyse quantities: the given elements in the quantity browser, grouped by the fields of
    /// ElementInfoControlerAQ1 (Category, Family, Type at first), with the saved configurations,
    /// the category choice and the colouring of the columns a schedule can show.
    /// </summary>
    public class AnalyseQuantities1
    {
        private readonly UIApplication _uiApp;

        public AnalyseQuantities1(UIApplication uiApp)
        {
            _uiApp = uiApp;
        }

        /// <summary>
        /// Shows the browser and returns how it was left: AdjustView keeps the elements chosen in
        /// its grid selected in the model.
        /// </summary>
        public FormAnalyseQuantities1.ExitCodes Show(List<Document> documents, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selected, string selectedParametersXmlFile)
        {
            FormAnalyseQuantities1 form = new FormAnalyseQuantities1(_uiApp, this, selectedParametersXmlFile);
            MultiConfigurationController2 configurations = new MultiConfigurationController2(GlobalConstants.Folder_MultiConfigurations);
            configurations.SortFilterController = new SortFilterController2(GlobalConstants.Folder_MultiConfigurationSortingFilters);
            form.FormMultiConfigurationController = configurations;
            form.ShowSelectCategories = true;
            form.CheckForScheduleColumns = true;
            form.ShowDialog(documents, elements, selected, selectedParametersXmlFile, new ElementInfoControlerAQ1());
            return form.ExitCode;
        }
    }
}
