using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.Forms
{
    /// <summary>
    /// The category picker of the element browser (as BID.ModifyElementsCategories of the VB part):
    /// the model categories that have elements in the document or its linked documents, by name; one
    /// is chosen, or several with MultiSelect. GetAllCategories fills the categories and their
    /// elements; a derived picker gathers others.
    /// </summary>
    public class SelectCategoryModify2 : Form
    {
        protected UIApplication _uiApp;
        protected Dictionary<string, Category> _categories = new Dictionary<string, Category>();

        public bool MultiSelect = true;
        /// <summary>The chosen categories by name; those set before the prompt start checked.</summary>
        public Dictionary<string, Category> SelectedCategories = new Dictionary<string, Category>();
        /// <summary>The elements of all the categories listed.</summary>
        public List<Element> Elements = new List<Element>();

        private readonly CheckedListBox _list = new CheckedListBox { Name = "checkedListBoxCategories", Dock = DockStyle.Fill, CheckOnClick = true, IntegralHeight = false };

        public SelectCategoryModify2(UIApplication uiApp)
        {
            _uiApp = uiApp;
            Name = "SelectCategoryModify2";
            Text = Localization.GetString("buttonSelectCategory");
            Size = new System.Drawing.Size(360, 480);
            StartPosition = FormStartPosition.CenterScreen;
            MinimizeBox = false;
            ShowInTaskbar = false;
            Button ok = new Button { Name = "buttonOK", Text = Localization.GetString("buttonOK", "OK"), DialogResult = DialogResult.OK };
            Button cancel = new Button { Name = "buttonCancel", Text = Localization.GetString("buttonCancel", "Cancel"), DialogResult = DialogResult.Cancel };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            buttons.Controls.AddRange(new Control[] { cancel, ok });
            Controls.Add(_list);
            Controls.Add(buttons);
            AcceptButton = ok;
            CancelButton = cancel;
            _list.ItemCheck += (sender, e) =>
            {
                if (MultiSelect || e.NewValue != CheckState.Checked)
                    return;
                foreach (int index in _list.CheckedIndices.Cast<int>().ToList())
                {
                    if (index != e.Index)
                        _list.SetItemChecked(index, false);
                }
            };
        }

        /// <summary>The model categories of the documents' elements, by name, and those elements.</summary>
        public virtual void GetAllCategories()
        {
            _categories = new Dictionary<string, Category>();
            Elements = new List<Element>();
            foreach (Document document in DocumentUtils.GetAllDocuments(_uiApp.ActiveUIDocument.Document))
            {
                foreach (Element element in new FilteredElementCollector(document).WhereElementIsNotElementType().ToElements())
                {
                    Category category = element.Category;
                    if (category == null || category.CategoryType != CategoryType.Model)
                        continue;
                    if (!_categories.ContainsKey(category.Name))
                        _categories.Add(category.Name, category);
                    Elements.Add(element);
                }
            }
            _categories = _categories.OrderBy(kv => kv.Key).ToDictionary(kv => kv.Key, kv => kv.Value);
        }

        /// <summary>Lists the categories, those selected checked.</summary>
        public void PopulateCategoryList(Dictionary<string, Category> categories)
        {
            _list.Items.Clear();
            if (categories == null)
                return;
            foreach (string name in categories.Keys)
                _list.Items.Add(name, SelectedCategories != null && SelectedCategories.ContainsKey(name));
        }

        /// <summary>True when the user confirmed at least one category (SelectedCategories).</summary>
        public bool PromptSelectCategory()
        {
            GetAllCategories();
            PopulateCategoryList(_categories);
            if (ShowDialog() != DialogResult.OK)
                return false;
            SelectedCategories = _list.CheckedItems.Cast<string>().ToDictionary(name => name, name => _categories[name]);
            return SelectedCategories.Count > 0;
        }

        /// <summary>The elements of the chosen categories.</summary>
        public List<Element> GetSelectedElements()
        {
            return Elements.Where(e => e.Category != null && SelectedCategories.ContainsKey(e.Category.Name)).ToList();
        }
    }
}
