/*
 * Shows one category's families from the active document as a tree, each family with its types
 * below it, after applying any registered family filters. The user picks a type node. Accepting
 * records the type id, calls the OK callback and then closes the form with OK. Optional buttons
 * forward the keep-dimensions flag to a callback, edit the controller's type-name pattern, or load
 * a family file and rebuild the tree. The tree stays empty until Initialize or
 * InitializeForTypeChange supplies the application and category. Filters added before that point
 * take effect on the first fill, and any filter added later rebuilds the tree.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// Lets the user choose a family type of a category from a tree of families and their types. OK hands
    /// the chosen type to the callback (a CategoryBrowserController replacement) and closes the form.
    /// </summary>
    public class CategoryBrowserForm : Form
    {
        /// <summary>
        /// Keeping the selection visible shows which type is chosen while focus is on the buttons.
        /// </summary>
        private readonly TreeView _tree = new TreeView { Dock = DockStyle.Fill, HideSelection = false };
        /// <summary>
        /// Starts hidden; ShowKeepOldDimensionsCheckBox shows it.
        /// </summary>
        private readonly CheckBox _keepOldDimensions = new CheckBox { Text = "Keep old dimensions", AutoSize = true, Visible = false };
        private readonly Button _buttonOk = new Button { Text = "OK" };
        private readonly Button _buttonClose = new Button { Text = "Close", DialogResult = DialogResult.Cancel };
        private readonly Button _buttonTypeNameConfiguration = new Button { Text = "Type names...", AutoSize = true, Visible = false };
        private readonly Button _buttonEditFamilySet = new Button { Text = "Load family...", AutoSize = true };

        private UIApplication _uiApp;
        private ElementId _categoryId;
        private CategoryBrowserController _controller;
        private Action<ElementId> _okCallBack;
        private Action<bool> _keepOldDimensionsCallBack;
        /// <summary>
        /// Each filter returns true to keep a family, and a family is shown only if every filter
        /// keeps it.
        /// </summary>
        private readonly List<Func<Family, bool>> _familyFilters = new List<Func<Family, bool>>();

        public CategoryBrowserForm(Form owner = null)
        {
            Owner = owner;
            Size = new Size(420, 520);
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            ShowInTaskbar = false;
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            // Right-to-left flow puts Close rightmost, then OK, then the two optional buttons,
            // with the check box leftmost.
            buttons.Controls.AddRange(new Control[] { _buttonClose, _buttonOk, _buttonTypeNameConfiguration, _buttonEditFamilySet, _keepOldDimensions });
            Controls.Add(_tree);
            Controls.Add(buttons);
            AcceptButton = _buttonOk;
            CancelButton = _buttonClose;
            _buttonOk.Click += (s, e) => AcceptSelection();
            // Only type nodes carry an ElementId tag, so double-clicking a family node only
            // expands or collapses it.
            _tree.NodeMouseDoubleClick += (s, e) => { if (e.Node.Tag is ElementId) AcceptSelection(); };
            // Each change of the check box is passed on, but only once a callback has been
            // registered.
            _keepOldDimensions.CheckedChanged += (s, e) => { if (_keepOldDimensionsCallBack != null) _keepOldDimensionsCallBack(_keepOldDimensions.Checked); };
            _buttonTypeNameConfiguration.Click += (s, e) => EditTypeNamePattern();
            _buttonEditFamilySet.Click += (s, e) => LoadFamily();
        }

        /// <summary>The type the user chose, or null.</summary>
        public ElementId SelectedElementId { get; private set; }

        /// <summary>Shows the types of the category's families for replacing the given elements through the controller.</summary>
        public void Initialize(UIApplication uiApp, ElementId categoryId, List<int> elementIds, Form owner, CategoryBrowserController controller)
        {
            _uiApp = uiApp;
            _categoryId = categoryId;
            _controller = controller;
            // Only this initializer keeps the controller, and EditTypeNamePattern needs it; after
            // InitializeForTypeChange that button does nothing.
            FillTree();
        }

        /// <summary>Shows the types of the category for changing the type of the elements (OK only returns the choice).</summary>
        public void InitializeForTypeChange(UIApplication uiApp, ElementId categoryId, List<Element> elements)
        {
            _uiApp = uiApp;
            _categoryId = categoryId;
            FillTree();
        }

        public void buttonOkCallBack(Action<ElementId> callBack)
        {
            _okCallBack = callBack;
        }

        public void cbKeepOldDimensionsCallBack(Action<bool> callBack)
        {
            _keepOldDimensionsCallBack = callBack;
        }

        public void SetFormCaption(string caption)
        {
            Text = caption;
        }

        public void ShowKeepOldDimensionsCheckBox(bool visible)
        {
            _keepOldDimensions.Visible = visible;
        }

        public void buttonTypeNameConfigurationVisible(bool visible)
        {
            _buttonTypeNameConfiguration.Visible = visible;
        }

        public void buttonEditFamilySetVisible(bool visible)
        {
            _buttonEditFamilySet.Visible = visible;
        }

        public void buttonCloseVisible(bool visible)
        {
            _buttonClose.Visible = visible;
        }

        public void buttonOkVisible(bool visible)
        {
            _buttonOk.Visible = visible;
        }

        /// <summary>Leaves out the category's families whose parameter (of the storage type) holds value.</summary>
        public void ExcludeCategoryFamilyHavingBuiltinParameter(ElementId categoryId, BuiltInParameter parameterId, StorageType storageType, int value)
        {
            // A family outside categoryId, or one with no category, always passes. A family of
            // that category is dropped when its parameter equals value.
            _familyFilters.Add(f => f.FamilyCategory == null || f.FamilyCategory.Id != categoryId || !HasValue(f, parameterId, storageType, value));
            FillTree();
        }

        /// <summary>Offers of the category only the families whose parameter (of the storage type) holds value.</summary>
        public void IncludeOnlyCategoryFamilyHavingBuiltinParameter(ElementId categoryId, BuiltInParameter parameterId, StorageType storageType, int value)
        {
            // Families of other categories pass, and the category's own families pass only when
            // the parameter equals value. Combined with an exclude filter for the same value, no
            // family of that category remains.
            _familyFilters.Add(f => f.FamilyCategory == null || f.FamilyCategory.Id != categoryId || HasValue(f, parameterId, storageType, value));
            FillTree();
        }

        /// <summary>
        /// Adds to categories the model categories of the document's family types, leaving out those in
        /// excluded; a non-empty categoryIds keeps only the categories with those ids.
        /// </summary>
        public static void FillCategories(Document document, ref HashSet<ElementId> categories, HashSet<BuiltInCategory> excluded, List<int> categoryIds)
        {
            // Passing the set by ref lets a null set be replaced by a new one that the caller then
            // sees.
            if (categories == null) categories = new HashSet<ElementId>();
            foreach (FamilySymbol symbol in new FilteredElementCollector(document).OfClass(typeof(FamilySymbol)).Cast<FamilySymbol>())
            {
                Category category = symbol.Category;
                if (category == null || category.CategoryType != CategoryType.Model) continue;
                int id = category.Id.IntegerValue;
                // The cast compares the category's integer id with BuiltInCategory values, so only
                // built-in categories can be excluded.
                if (excluded != null && excluded.Contains((BuiltInCategory)id)) continue;
                // A null or empty categoryIds places no restriction on ids.
                if (categoryIds != null && categoryIds.Count > 0 && !categoryIds.Contains(id)) continue;
                categories.Add(category.Id);
            }
        }

        private static bool HasValue(Family family, BuiltInParameter parameterId, StorageType storageType, int value)
        {
            Parameter parameter = family.get_Parameter(parameterId);
            if (parameter == null || parameter.StorageType != storageType) return false;
            // The comparison depends on the storage type: integers and element ids compare
            // exactly, and doubles within 1e-9, so a value of 1 matches 1.0. Any other storage
            // type never matches.
            return storageType == StorageType.Integer ? parameter.AsInteger() == value
                : storageType == StorageType.ElementId ? parameter.AsElementId().IntegerValue == value
                : storageType == StorageType.Double && Math.Abs(parameter.AsDouble() - value) < 1e-9;
        }

        /// <summary>One node per family of the category (sorted by name) with its types below; Tag of a type node is its id.</summary>
        private void FillTree()
        {
            if (_uiApp == null || _categoryId == null) return;
            Document document = _uiApp.ActiveUIDocument.Document;
            // Symbols are grouped by family id, and each family is taken from its first symbol.
            // Types are sorted by name, the filters are applied per family, and families are
            // ordered by name. The query only runs when the loop below enumerates it.
            var families = new FilteredElementCollector(document).OfClass(typeof(FamilySymbol)).Cast<FamilySymbol>()
                .Where(s => s.Category != null && s.Category.Id == _categoryId)
                .GroupBy(s => s.Family.Id)
                .Select(g => new { Family = g.First().Family, Types = g.OrderBy(s => s.Name).ToList() })
                .Where(f => _familyFilters.All(filter => filter(f.Family)))
                .OrderBy(f => f.Family.Name);
            // BeginUpdate and EndUpdate stop repainting during the clear and refill, which happen
            // again after every filter change or family load.
            _tree.BeginUpdate();
            _tree.Nodes.Clear();
            foreach (var family in families)
            {
                TreeNode familyNode = _tree.Nodes.Add(family.Family.Name);
                foreach (FamilySymbol type in family.Types)
                    familyNode.Nodes.Add(new TreeNode(type.Name) { Tag = type.Id });
            }
            // Expanding every node shows all types without extra clicks.
            _tree.ExpandAll();
            _tree.EndUpdate();
        }

        private void AcceptSelection()
        {
            // A family node has no ElementId tag, so the cast gives null and the accept is
            // ignored.
            ElementId id = _tree.SelectedNode == null ? null : _tree.SelectedNode.Tag as ElementId;
            if (id == null) return;
            SelectedElementId = id;
            // The callback, e.g. a controller replacement, runs while the form is still open and
            // before DialogResult is set.
            if (_okCallBack != null) _okCallBack(id);
            DialogResult = DialogResult.OK;
            // The explicit Close also covers a form shown without ShowDialog, where setting
            // DialogResult alone does not close it.
            Close();
        }

        /// <summary>Asks for the name pattern of the types made to keep old dimensions.</summary>
        private void EditTypeNamePattern()
        {
            if (_controller == null) return;
            using (Form dialog = new Form { Text = _buttonTypeNameConfiguration.Text, Size = new Size(360, 130), StartPosition = FormStartPosition.CenterParent, FormBorderStyle = FormBorderStyle.FixedDialog })
            {
                TextBox box = new TextBox { Text = _controller.TypeNamePattern, Dock = DockStyle.Top };
                Label hint = new Label { Text = "{0} type name, {1} width, {2} height (mm)", Dock = DockStyle.Top };
                Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
                // Docking is laid out from the last control added, so the text box takes the top
                // edge, the hint sits below it, and OK sits at the bottom.
                dialog.Controls.AddRange(new Control[] { ok, hint, box });
                dialog.AcceptButton = ok;
                // A pattern without {0} is ignored and the old one is kept; e.g. "{1}x{2}" is
                // rejected. Closing the dialog without OK also keeps the old pattern.
                if (dialog.ShowDialog(this) == DialogResult.OK && box.Text.Contains("{0}")) _controller.TypeNamePattern = box.Text;
            }
        }

        /// <summary>Loads a family file chosen by the user and shows its types.</summary>
        private void LoadFamily()
        {
            if (_uiApp == null) return;
            using (OpenFileDialog dialog = new OpenFileDialog { Filter = "Family|*.rfa" })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK) return;
                LoadFamilyResult result = LoadFamilyResult.Failed;
                // The tree is refilled after the call whatever the load's outcome, so newly loaded
                // types of the category appear.
                FamilyLoaderUtilities.LoadFamily(_uiApp, dialog.FileName, false, ref result, Text, false);
                FillTree();
            }
        }
    }
}
