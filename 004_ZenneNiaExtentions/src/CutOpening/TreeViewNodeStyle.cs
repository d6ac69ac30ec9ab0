/*
 * Node display settings: image key, bold flag, text colour defaulting to black.
 */
namespace ZenneNia.Extentions.CutOpening
{
    using System;
    using System.Drawing;

    public class TreeViewNodeStyle
    {
        public String ImageKey;
        public Boolean Bold;
        public Color TextColor = Color.Black;
    }
}
