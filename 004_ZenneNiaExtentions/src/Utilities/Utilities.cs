using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.Utilities
{
    public static class Utilities
    {
        /// <summary>
        /// The category's name in the document; a category the document lacks gives its enum name.
        /// </summary>
        public static string GetLabelFor(Document document, BuiltInCategory category)
        {
            Category found = document.Settings.Categories[category];
            return found != null ? found.Name : category.ToString();
        }

        /// <summary>
        /// Shows the rows of the tree node in the browser (its node becomes the selected one);
        /// clearSelect leaves no grid row selected.
        /// </summary>
        public static void SetRowFilter(ElementBrowserModify2 browser, System.Windows.Forms.TreeNode node, bool clearSelect)
        {
            if (browser.bidBrowser.treeView.SelectedNode != node)
                browser.bidBrowser.treeView.SelectedNode = node;
            else
                browser.bidBrowser.treeView_AfterSelect(browser.bidBrowser.treeView, null);
            if (clearSelect)
                browser.bidBrowser.dataGridView.ClearSelection();
        }
    }
}
