/*
 * Runs the sort-mark workflow for one Revit category. It collects the category's instance
 * elements, builds a configuration and checks that the sort-mark parameter exists on them. It then
 * shows a modal dialog backed by a presenter and by configuration files preloaded into the
 * application data folder. If the user confirms, it numbers the elements with the configuration
 * chosen in the dialog while a progress message is shown. Both overloads return false when the
 * category has no elements, when the parameter is missing or when the dialog is not confirmed with
 * OK.
 */
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using ZenneNia.Extentions.Utilities;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using Microsoft.VisualBasic;
using ZenneNia.Extentions.Common.Controls.SortMark.Controllers;
using ZenneNia.Extentions.Common.Controls.SortMark.Forms;
using ZenneNia.Extentions.Common.Controls.SortMark.MultiConfig;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls.SortMark
{
    public class SortMark
    {
        /// <summary>
        /// Forwards to the full overload and discards the sorted result list.
        /// </summary>
        public static bool Sort(UIApplication uiApp, Category category, string parameterName, ref List<Element> sortElements, string defaultConfigurationPath, bool setFormLocationByMouse = false, bool setSortByLines = true)
        {
            List<Element> sortedElements;
            return Sort(uiApp, category, parameterName, ref sortElements, out sortedElements, defaultConfigurationPath, setFormLocationByMouse, setSortByLines);
        }

        /// <summary>
        /// When sortElements is null, it is replaced by every element of the category, so the
        /// caller sees that list through the ref argument. sortedElements is set to an empty list
        /// first, so the out value is defined on every early return.
        /// </summary>
        public static bool Sort(UIApplication uiApp, Category category, string parameterName, ref List<Element> sortElements, out List<Element> sortedElements, string defaultConfigurationPath, bool setFormLocationByMouse = false, bool setSortByLines = true)
        {
            sortedElements = new List<Element>();

            List<Element> elements = SortMarkCommon.GetElementsByCategory(uiApp.ActiveUIDocument.Document, category);
            if (elements.Count == 0)
            {
                Interaction.MsgBox("Elements not found.", MsgBoxStyle.OkOnly);
                return false;
            }
            SMConfig config = null;
            BuiltInCategory ctgryBltn = TelveTor.ElementUtils.CategoryUtils.GetBuiltInCategory(category);

            if (config == null)
            {
                config = new SMConfig(category, parameterName);
            }

            // Sub-numbering and enums are switched on only for structural framing and structural
            // columns. For every other category both are explicitly switched off.
            if (category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFraming || category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralColumns)
            {
                config.EnableSubNumbering = true;
                config.EnableEnums = true;
            }
            else
            {
                config.EnableSubNumbering = false;
                config.EnableEnums = false;
            }

            // FixAndRemoveNonAvailableParams below receives these parameters, so they must be
            // collected from the elements first.
            SMParameters parameters = SMParameterAnalizer.CollectParameters(config, elements);

            config.SetSortByLines(setSortByLines);

            config.FixAndRemoveNonAvailableParams(parameters);
            if (config.PredefinedParameters.ParameterSortMark.Exists == false)
            {
                Interaction.MsgBox("SortMark parameter '" + config.PredefinedParameters.ParameterSortMark.InternalName + "' does not exists!", MsgBoxStyle.OkOnly);
                return false;
            }
            if (sortElements == null)
            {
                sortElements = elements;
            }

            config.SetData(uiApp);
            // The third argument tells the form whether the selection covers the whole category.
            // For example, 12 selected out of 40 elements passes false and a count of 12.
            FormSortMark form = new FormSortMark(parameters, ref config, sortElements.Count == elements.Count, sortElements.Count);
            // set the form position.
            form.SetFormLocationByMouse = setFormLocationByMouse;
            form._uiApp = uiApp;
            form.EnableSubNumbering = config.EnableSubNumbering;
            form.EnableEnums = config.EnableEnums;
            form.PredefinedParameters = config.PredefinedParameters;
            form.setSortByLines = setSortByLines;

            // The repository reads from the preloader's destination directory, so the files for
            // this built-in category are loaded there before the repository is created.
            SMConfigFilesPreloader preloader = new SMConfigFilesPreloader(defaultConfigurationPath, ApplicationData.GetApplicationDataAndToolFolder());
            preloader.LoadNeededFilesToDestination(ctgryBltn);
            SMConfigRepository configRepository = new SMConfigRepository(preloader.DestinationDirectory, category, parameterName);
            SMMultiConfigPresenter presenter = new SMMultiConfigPresenter(form, configRepository);
            form.ShowDialog();
            if (form.DialogResult != System.Windows.Forms.DialogResult.OK)
            {
                return false;
            }
            // The configuration edited in the dialog replaces the local one. Because it is a
            // different object, SetData is applied to it again before numbering.
            config = form.SelectedConfiguration.Item;
            form.Close();
            config.SetData(uiApp);

            ProgressUtilities.Show(Tallenex.Mui.Localization.GetString("messgeUpdatingProject"));
            SMNumbering.SortMarkElements(sortElements, config, out sortedElements);
            // Sort Mark end.
            Tallenex.Gui.Forms.Progress.Hide();
            return true;
        }
    }
}
