using System.Windows.Forms;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// Localized texts by message code.
    /// </summary>
    public static class TranslationUtilities
    {
        public static string GetMessageText(string messageCode)
        {
            return Localization.GetString(messageCode);
        }

        /// <summary>
        /// Menu items are named by their message code; an item without an entry keeps its text.
        /// </summary>
        public static void Translate(ContextMenuStrip menu)
        {
            Translate(menu.Items);
        }

        private static void Translate(ToolStripItemCollection items)
        {
            foreach (ToolStripItem item in items)
            {
                if (!string.IsNullOrEmpty(item.Name))
                    item.Text = Localization.GetString(item.Name, item.Text);
                if (item is ToolStripDropDownItem dropDown)
                    Translate(dropDown.DropDownItems);
            }
        }
    }
}
