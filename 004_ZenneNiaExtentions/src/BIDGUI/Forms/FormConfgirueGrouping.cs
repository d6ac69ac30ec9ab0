/*
 * Shows a UcConfigureGrouping control set up with an ElementFilter and its selection, with an
 * optional caption, and places it at the mouse on load. The form size and the control's splitter
 * distance are saved in static fields on closing and reapplied on the next load. After that, the
 * control's _isLoaded flag is set.
 */
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.BIDGUI.Forms
{
    public class FormConfgirueGrouping : Form
    {
        private System.ComponentModel.IContainer components;
        private UcConfigureGrouping elementFilter;
        private TableLayoutPanel tableMain;

        public FormConfgirueGrouping()
        {
            InitializeComponent();
        }

        /// <summary>
        /// This constructor chains to the default one first, so elementFilter exists before Init is
        /// called.
        /// </summary>
        public FormConfgirueGrouping(ElementFilter filter, ElementFilterSelected filterSelected) : this()
        {
            elementFilter.Init(filter, filterSelected);
        }
        public FormConfgirueGrouping(ElementFilter filter, ElementFilterSelected filterSelected, string caption) : this(filter, filterSelected)
        {
            Text = caption;
        }

        static int formHeight;
        static int formWidth;
        static int splitterDistance;

        private void FormConfgirueFilter_Load(object sender, System.EventArgs e)
        {
            this.SetFormLocationByMouse();
            SetSize();
            // The flag is set only after the size and splitter have been restored.
            elementFilter._isLoaded = true;
        }

        private void SetSize()
        {
            // A width of 0 means no instance has closed yet, so the designer size and splitter are
            // kept.
            if (formWidth != 0)
            {
                Size = new System.Drawing.Size(formWidth, formHeight);
                elementFilter.splitContainer1.SplitterDistance = splitterDistance;
            }
        }

        private void FormConfgirueFilter_FormClosing(object sender, FormClosingEventArgs e)
        {
            // These are the outer Height and Width, which match the Size that SetSize assigns.
            formHeight = Height;
            formWidth = Width;
            splitterDistance = elementFilter.splitContainer1.SplitterDistance;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.elementFilter = new UcConfigureGrouping();
            this.tableMain = new TableLayoutPanel();
            this.tableMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // elementFilter
            // 
            this.elementFilter.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.elementFilter.Location = new System.Drawing.Point(3, 3);
            this.elementFilter.Margin = new Padding(3, 3, 0, 0);
            this.elementFilter.Name = "elementFilter";
            this.elementFilter.Size = new System.Drawing.Size(214, 471);
            this.elementFilter.TabIndex = 0;
            // 
            // tableMain
            // 
            this.tableMain.ColumnCount = 1;
            this.tableMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
            this.tableMain.Controls.Add(this.elementFilter, 0, 0);
            this.tableMain.Dock = DockStyle.Fill;
            this.tableMain.Location = new System.Drawing.Point(0, 0);
            this.tableMain.Name = "tableMain";
            this.tableMain.RowCount = 1;
            this.tableMain.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            this.tableMain.Size = new System.Drawing.Size(217, 474);
            this.tableMain.TabIndex = 1;
            // 
            // FormConfgirueGrouping
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(217, 474);
            this.Controls.Add(this.tableMain);
            this.MinimumSize = new System.Drawing.Size(195, 350);
            this.Name = "FormConfgirueFilterModify2";
            this.ShowIcon = false;
            this.Text = "FormConfgirueFilterModify2";
            this.FormClosing += new FormClosingEventHandler(this.FormConfgirueFilter_FormClosing);
            this.Load += new System.EventHandler(this.FormConfgirueFilter_Load);
            this.tableMain.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
