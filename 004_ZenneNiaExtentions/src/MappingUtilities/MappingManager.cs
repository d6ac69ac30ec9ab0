/*
 * Collects the inputs for the mapping dialog and opens it modally: documents, elements,
 * categories, default columns and grouping, and the schema identifiers for stored mapping data.
 * ShowMappingForm copies these into the form and a controller and returns the dialog's result, so
 * every property should be set beforehand.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using Autodesk.Revit.UI;

using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Persistence;

namespace ZenneNia.Extentions.MappingUtilities
{
    public class MappingManager
    {
        /// <summary>
        /// Application handle taken at construction and passed through to the dialog.
        /// </summary>
        Autodesk.Revit.UI.UIApplication _uiApp;

        public List<ElementInfoCS> AllElements { get; set; }
        public HashSet<ElementInfoCS> InitialElements { get; set; }
        public List<Autodesk.Revit.DB.Document> AllDocuments { get; set; }
        public HashSet<int> PredefinedCategories { get; set; }

        public List<ParameterInfo> DefaultParameterColumns { get; set; }
        public List<string> DefaulGroupingFields { get; set; }

        public bool EnableMultipleCategories { get; set; }

        public List<Persistance.MappingColumnData> mappingColumnData { get; set; }

        public System.Windows.Forms.DialogResult ShowMappingForm(string formCapture)
        {

            ZenneNia.Extentions.MappingUtilities.Forms.MODIFY2_Mapping mapPanel = new Forms.MODIFY2_Mapping();
            Controllers.CommonCommandsController commonCommandsController = new Controllers.CommonCommandsController(DefaultParameterColumns, DefaulGroupingFields);
            // The controller gets only the parameters file name without folder or extension, while
            // the dialog receives the full path.
            commonCommandsController.ParametersFileName = Path.GetFileNameWithoutExtension(File_SelectedParametersFile);

            mapPanel.FormController = commonCommandsController;

            mapPanel.CategoryIds = PredefinedCategories;

            // With EnableMultipleCategories false, the user is held to PredefinedCategories.
            if (!EnableMultipleCategories) mapPanel.DissablePickCategoriesButton(true);

            mapPanel.Mapping_SchemaName = Mapping_SchemaName;
            mapPanel.Mapping_FieldName = Mapping_FieldName;
            mapPanel.Mapping_Documentation = Mapping_Documentation;
            mapPanel.Mapping_Persistance_GUID = Mapping_Persistance_GUID;
            mapPanel.mappingColumnData = mappingColumnData;

            mapPanel.Text = formCapture;

            // ShowDialog blocks until the form closes, so DialogResult is read only after that.
            mapPanel.ShowDialog(_uiApp, AllDocuments, AllElements, InitialElements, File_SelectedParametersFile);

            return mapPanel.DialogResult;
        }

        public string File_SelectedParametersFile = ZenneNia.Extentions.Common.Controls.GlobalConstantsBid.File_SelectedParameters;


        /// <summary>
        /// Default schema identifiers for the stored mapping; they match the defaults in
        /// MappingProjectInfoPersistance, and the form receives whatever values these hold when
        /// ShowMappingForm runs.
        /// </summary>
        public string Mapping_SchemaName = "CutOpeningMappingDataSchema";
        public string Mapping_FieldName = "CutOpeningMappingDataField";
        public string Mapping_Documentation = "Schema for CutOpening element types mapping";
        public Guid Mapping_Persistance_GUID = new Guid("A490E546-E9B4-4E22-98D1-7A069B7724C8");

        public string CodeID = "E2D22849-8F60-47E6-906F-A97E8921A74A";



        public MappingManager(Autodesk.Revit.UI.UIApplication uiApp)
        {
            _uiApp = uiApp;
        }


    }
}
