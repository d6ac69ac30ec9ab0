using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Forms;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// The browser as the U-value form embeds it: named by its selected-parameters file, grouped by
    /// the form's controller, its elements chosen by category when none are given.
    /// </summary>
    public partial class ElementBrowserModify2
    {
        public ElementBrowserModify2(string selectedParametersFileName) : this()
        {
            Init(selectedParametersFileName);
        }

        public BidBrowserModify2 BidBrowser
        {
            get { return bidBrowser; }
        }

        /// <summary>
        /// Shows the elements grouped by the controller's fields. Without elements (or with
        /// selectCategories) the category picker chooses the categories, and its elements of them
        /// are shown; false when it is cancelled or there is nothing to show.
        /// </summary>
        public bool Init(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements,
            SelectCategoryModify2 selectCategory, ElementInfoControler controler, bool selectCategories, bool temp)
        {
            if (controler != null)
                this.controler = controler;
            if (allDocuments == null)
                allDocuments = TelveTor.ElementUtils.DocumentUtils.GetAllDocuments(uiApp.ActiveUIDocument.Document);
            if (selectCategory != null && (selectCategories || elements == null || elements.Count == 0))
            {
                if (!selectCategory.PromptSelectCategory())
                    return false;
                elements = selectCategory.GetSelectedElements().Select(e => new ElementInfoCS(e, allDocuments, true, null)).ToList();
                _selectedCategories = selectCategory.SelectedCategories.Values.ToList();
            }
            string selectedCategory = null;
            return Init(uiApp, allDocuments, elements, selectedElements, null, temp, ref selectedCategory);
        }
    }
}
