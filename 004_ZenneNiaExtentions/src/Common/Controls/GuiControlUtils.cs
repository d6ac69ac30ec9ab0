using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace ZenneNia.Extentions.Common.Controls
{
    public static class GuiControlUtils
    {
        /// <summary>The control of that name in the control's tree (itself included), or null.</summary>
        public static Control GetControlByName(Control root, string name)
        {
            if (root.Name == name)
                return root;
            Control[] found = root.Controls.Find(name, true);
            return found.Length > 0 ? found[0] : null;
        }

        /// <summary>The width the widest of the texts takes in the font, in pixels.</summary>
        public static int GetBiggestWidthFromList(List<string> texts, Graphics graphics, Font font)
        {
            return texts.Count == 0 ? 0 : texts.Max(t => (int)System.Math.Ceiling(graphics.MeasureString(t, font).Width));
        }
    }
}
