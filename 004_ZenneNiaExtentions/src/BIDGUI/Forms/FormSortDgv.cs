/*
 * Shows a UcSortDgv control set up with an ElementFilter and its selection, with an optional
 * caption. On load the form is placed at the mouse. If an earlier instance has closed, it is also
 * resized to the width and height that were saved in static fields on closing.
 */
using System.Windows.Forms;
using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.BIDGUI.Forms
{
    public class FormSortDgv : Form
    {
        private System.ComponentModel.IContainer components;
        private UcSortDgv elementFilter;

        public FormSortDgv()
        {
            InitializeComponent();
        }

        /// <summary>
        /// This constructor runs the default one first, so elementFilter is created before Init is
        /// called.
        /// </summary>
        public FormSortDgv(ElementFilter filter, ElementFilterSelected filterSelected) : this()
        {
            elementFilter.Init(filter, filterSelected);
        }
        public FormSortDgv(ElementFilter filter, ElementFilterSelected filterSelected, string caption) : this(filter, filterSelected)
        {
            Text = caption;
        }

        /// <summary>
        /// These fields are static, so the saved size is shared by every FormSortDgv for the life
        /// of the process.
        /// </summary>
        static int formHeight;
        static int formWidth;

        private void FormConfgirueFilter_Load(object sender, System.EventArgs e)
        {
            this.SetFormLocationByMouse();
            SetSize();
        }

        private void SetSize()
        {
            // A width of 0 means nothing is saved yet, and the designer size is kept.
            if (formWidth != 0)
                Size = new System.Drawing.Size(formWidth, formHeight);
        }

        private void FormConfgirueFilter_FormClosing(object sender, FormClosingEventArgs e)
        {
            formHeight = Height;
            formWidth = Width;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.elementFilter = new UcSortDgv();
            this.SuspendLayout();
            // 
            // elementFilter
            // 
            this.elementFilter.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.elementFilter.Location = new System.Drawing.Point(2, 12);
            this.elementFilter.Margin = new Padding(3, 3, 0, 0);
            this.elementFilter.Name = "elementFilter";
            this.elementFilter.Size = new System.Drawing.Size(168, 384);
            this.elementFilter.TabIndex = 0;
            // 
            // FormSortDgv
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(169, 409);
            this.Controls.Add(this.elementFilter);
            this.MaximizeBox = false;
            this.MinimumSize = new System.Drawing.Size(170, 290);
            this.Name = "FormConfgirueFilter";
            this.ShowIcon = false;
            this.SizeGripStyle = SizeGripStyle.Show;
            this.Text = "FormConfgirueFilter";
            this.FormClosing += new FormClosingEventHandler(this.FormConfgirueFilter_FormClosing);
            this.Load += new System.EventHandler(this.FormConfgirueFilter_Load);
            this.ResumeLayout(false);
        }
    }
}
