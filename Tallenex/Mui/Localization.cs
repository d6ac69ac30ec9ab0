using System.Resources;
using System.Windows.Forms;

namespace Tallenex.Mui
{
    /// <summary>
    /// Localised texts from the library's resource table (Strings.resx). A key with no entry gives the key itself,
    /// or the default text the caller passes.
    /// </summary>
    public static class Localization
    {
        private static readonly ResourceManager resources = new ResourceManager("Tallenex.Mui.Strings", typeof(Localization).Assembly);

        public static string GetString(string key)
        {
            return GetString(key, key);
        }

        public static string GetString(string key, string defaultValue)
        {
            if (string.IsNullOrEmpty(key))
                return defaultValue;
            return resources.GetString(key) ?? defaultValue;
        }

        /// <summary>The entry with the values put into its {0}, {1}, ... places.</summary>
        public static string GetString(string key, params string[] args)
        {
            return string.Format(GetString(key), args);
        }

        /// <summary>
        /// Sets the text of a form or user control and of the controls and menu items in it, from the entries
        /// "TypeName.ControlName" (the root's own text: "TypeName"); controls without an entry keep their text.
        /// </summary>
        public static void SetControlsText(Control root)
        {
            var prefix = root.GetType().Name;
            root.Text = GetString(prefix, root.Text);
            SetChildrenText(root, prefix);
        }

        public static void SetControlText(Control control)
        {
            SetControlsText(control);
        }

        private static void SetChildrenText(Control parent, string prefix)
        {
            foreach (Control control in parent.Controls)
            {
                if (!string.IsNullOrEmpty(control.Name))
                    control.Text = GetString(prefix + "." + control.Name, control.Text);
                if (control is ToolStrip toolStrip)
                    SetItemsText(toolStrip.Items, prefix);
                if (control.ContextMenuStrip != null)
                    SetItemsText(control.ContextMenuStrip.Items, prefix);
                SetChildrenText(control, prefix);
            }
        }

        private static void SetItemsText(ToolStripItemCollection items, string prefix)
        {
            foreach (ToolStripItem item in items)
            {
                if (!string.IsNullOrEmpty(item.Name))
                    item.Text = GetString(prefix + "." + item.Name, item.Text);
                if (item is ToolStripDropDownItem dropDown)
                    SetItemsText(dropDown.DropDownItems, prefix);
            }
        }
    }
}
