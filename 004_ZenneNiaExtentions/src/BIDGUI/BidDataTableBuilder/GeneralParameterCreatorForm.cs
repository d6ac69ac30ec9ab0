/*
 * Extends the shared parameter dialog so that OK also creates the parameter in the active
 * document, bound to the categories of the given elements. The constructor feeds the base form the
 * document's existing shared parameter names and the parameter types grouped by discipline, then
 * presets the binding. Accept builds the single definition and writes it to the chosen file and
 * group.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.BIDGUI.BidDataTableBuilder
{
    /// <summary>
    /// The parameter dialog that also creates the parameter: on OK the shared parameter is made and
    /// bound to the elements' categories (in a transaction of its own when none is open).
    /// </summary>
    public class GeneralParameterCreatorForm : FormAddSharedParameter
    {
        private readonly List<Element> _elements;

        public GeneralParameterCreatorForm(UIApplication uiApp, string caption, List<Element> elements, bool instance)
            : base(uiApp.ActiveUIDocument.Document, SharedParameterInfo.GetExistingSharedParameters(uiApp.ActiveUIDocument.Document, false),
                UnitTypeEnumerator.GetGroupedParameterTypesByUnitGroup(uiApp.ActiveUIDocument.Document))
        {
            _elements = elements;
            Text = caption;
            // The caller's binding choice replaces the base default of Instance; both radio
            // buttons are set explicitly.
            radioButtonInstance.Checked = instance;
            radioButtonType.Checked = !instance;
        }

        protected override bool Accept()
        {
            CategorySet categories = new CategorySet();
            foreach (Category category in CategoryUtils.FilterOutCategoriesWHichDoNotAllowBounding(CategoryUtils.ExtractAvailableCategoriesFromElements(_elements)))
                categories.Insert(category);
            // When none of the elements' categories allows binding, Accept returns false and the
            // dialog stays open, with the settings already saved by the base form.
            if (categories.IsEmpty)
                return false;
            // The user's file is used only when the tools' file is not chosen and the path names
            // an existing file. Otherwise the tools' file is used, with the component's display
            // name as the group.
            bool custom = !Settings.UseGeneral && !string.IsNullOrWhiteSpace(Settings.File) && File.Exists(Settings.File);
            Dictionary<string, SharedParameters.Definition> definitions = new Dictionary<string, SharedParameters.Definition>
            {
                [ParameterForCreation.Name] = new SharedParameters.Definition(ParameterForCreation.Name, ParameterForCreation.ParameterType, categories,
                    ParameterForCreation.ParameterGroup, true, !ParameterForCreation.Instance)
            };
            string file = custom ? Settings.File : SharedParameters.tools4RevitSharedFile;
            string group = custom && !string.IsNullOrWhiteSpace(Settings.Group) ? Settings.Group : ConfigAppDomain.GetComponentDisplayName();
            // While a transaction is already open the parameter is created directly, since Revit
            // cannot start a second transaction then. Otherwise a transaction named after the
            // dialog caption wraps the change.
            if (_document.IsModifiable)
            {
                SharedParameters.CreateSharedParametersNew(_document, file, group, definitions);
                return true;
            }
            using (Transaction transaction = new Transaction(_document, Text))
            {
                transaction.Start();
                SharedParameters.CreateSharedParametersNew(_document, file, group, definitions);
                transaction.Commit();
            }
            return true;
        }
    }
}
