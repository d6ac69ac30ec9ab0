// Stand-in for the Elsehemy SuperToolTip control (third-party, can't be had here): a tooltip for the
// cells of a DataGridView that shows a body text and, below it, a footer image. Only the members the
// code calls.
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Elsehemy
{
    public class SuperToolTipInfo
    {
        public string BodyText { get; set; }
        public Font BodyFont { get; set; }
        public Image FooterImage { get; set; }
        public bool ShowFooter { get; set; }
    }

    public class SuperToolTipInfoWrapper
    {
        public SuperToolTipInfo SuperToolTipInfo { get; set; }
        public bool UseSuperToolTip { get; set; }
    }

    public class SuperToolTip : Component
    {
        private const int margin = 4;
        private readonly ToolTip toolTip = new ToolTip { OwnerDraw = true };
        private readonly Dictionary<DataGridViewCell, SuperToolTipInfoWrapper> cells = new Dictionary<DataGridViewCell, SuperToolTipInfoWrapper>();
        private DataGridView grid;
        private SuperToolTipInfo shown;

        public SuperToolTip(IContainer container)
        {
            container?.Add(this);
            toolTip.Popup += OnPopup;
            toolTip.Draw += OnDraw;
        }

        /// <summary>The grid whose cells get tooltips (its own cell tooltips are turned off).</summary>
        public void SetDG(DataGridView dataGridView)
        {
            grid = dataGridView;
            grid.ShowCellToolTips = false;
            grid.CellMouseEnter += (s, e) => ShowFor(e.RowIndex, e.ColumnIndex);
            grid.CellMouseLeave += (s, e) => toolTip.Hide(grid);
        }

        public void SetSuperStuff(DataGridViewCell cell, SuperToolTipInfoWrapper info)
        {
            cells[cell] = info;
        }

        private void ShowFor(int row, int column)
        {
            if (row < 0 || column < 0)
                return;
            if (!cells.TryGetValue(grid.Rows[row].Cells[column], out var wrapper) || !wrapper.UseSuperToolTip || wrapper.SuperToolTipInfo == null)
                return;
            shown = wrapper.SuperToolTipInfo;
            var cellBox = grid.GetCellDisplayRectangle(column, row, false);
            toolTip.Show(shown.BodyText ?? "", grid, cellBox.Left, cellBox.Bottom + 2);
        }

        private Font BodyFont => shown.BodyFont ?? SystemFonts.DefaultFont;

        private Image Footer => shown.ShowFooter ? shown.FooterImage : null;

        private void OnPopup(object sender, PopupEventArgs e)
        {
            var text = TextRenderer.MeasureText(shown.BodyText ?? "", BodyFont, new Size(400, 0), TextFormatFlags.WordBreak);
            int width = text.Width, height = text.Height;
            if (Footer != null)
            {
                width = System.Math.Max(width, Footer.Width);
                height += margin + Footer.Height;
            }
            e.ToolTipSize = new Size(width + 2 * margin, height + 2 * margin);
        }

        private void OnDraw(object sender, DrawToolTipEventArgs e)
        {
            e.DrawBackground();
            e.DrawBorder();
            var textBox = new Rectangle(margin, margin, e.Bounds.Width - 2 * margin, e.Bounds.Height - 2 * margin);
            if (Footer != null)
            {
                textBox.Height -= Footer.Height + margin;
                e.Graphics.DrawImage(Footer, margin, textBox.Bottom + margin, Footer.Width, Footer.Height);
            }
            TextRenderer.DrawText(e.Graphics, shown.BodyText ?? "", BodyFont, textBox, SystemColors.InfoText, TextFormatFlags.WordBreak);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                toolTip.Dispose();
            base.Dispose(disposing);
        }
    }
}
