/*
 * Hosts a UcBidData control in a dialog that closes with OK or Cancel, and remembers its window
 * bounds and splitter position between instances. Load restores the saved position and FormClosing
 * saves it. Shown tries to select elements in the project, turns on cell coloring, and then either
 * runs a formula recalculation through the modal-or-modeless task executor or colors the cells
 * directly.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;
using ZenneNia.Extentions.BIDGUI;
using ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Utilities;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ModifyModlessFormControls = ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;

namespace ZenneNia.Extentions.BIDGUI.Forms
{
    public class FormBidData : Form, F1Help
    {
        /// <summary>
        /// These fields are static, so every FormBidData in the process shares them; a locationX of
        /// 0 is read as nothing saved yet.
        /// </summary>
        static int locationX;
        static int locationY;
        public static int height;
        public static int width;
        static int splitterDistance;

        private IContainer components;
        public UcBidData bidData;

        public FormBidData()
        {
            InitializeComponent();

            // The handler is subscribed only at run time, not in the designer.
            if (!DesignMode)
                bidData.CancelClick += bidData_CancelClick;
        }

        public virtual void bidData_OKClick(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        public virtual void bidData_RefreshClick(object sender, EventArgs e)
        {
            bidData.RefreshBidControllWithData();
        }

        public void bidData_CancelClick(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void FormBidData_Load(object sender, EventArgs e)
        {
            SetPosition();
        }

        private void FormBidData_FormClosing(object sender, FormClosingEventArgs e)
        {
            SavePosition();
        }

        private void SavePosition()
        {
            // When the form is minimized or maximized, RestoreBounds gives the normal-state
            // rectangle, so the next instance reopens at its restored size rather than the
            // maximized one.
            Rectangle bounds = WindowState == FormWindowState.Normal ? Bounds : RestoreBounds;
            locationX = bounds.X;
            locationY = bounds.Y;
            height = bounds.Height;
            width = bounds.Width;
            // If reading the splitter distance throws, the catch keeps the last saved value and
            // lets closing go on.
            try
            {
                splitterDistance = bidData.splitContainerTreeAndDataGridView.SplitterDistance;
            }
            catch
            {
            }
        }
        private void SetPosition()
        {
            // A saved X of 0 is treated the same as nothing saved, so the form falls back to (100,
            // 100) with its designer size.
            if (locationX != 0)
            {
                Location = new Point(locationX, locationY);
                Size = new Size(width, height);
                try
                {
                    // SplitContainer throws when SplitterDistance is outside its allowed range,
                    // for example after a size change; the catch still lets the form open.
                    bidData.splitContainerTreeAndDataGridView.SplitterDistance = splitterDistance;
                }
                catch
                {
                }
            }
            else
                Location = new Point(100, 100);
        }

        public void OpenHelp(object sender, HelpEventArgs hlpevent)
        {
            ConfigAppDomain.ShowHelp();
        }

        protected virtual void FormBidData_Shown(object sender, EventArgs e)
        {
            try
            {
                // Any failure while selecting elements is swallowed, so coloring and recalculation
                // below still run.
                if (bidData._elementViewControl != null)
                    bidData._elementViewControl.SelectElementsInProject(false);
            }
            catch
            {
            }
            bidData.performColoring = true;
            // When recalculation is available, all formulas are recalculated through the executor
            // under ModelessDomainName and the method returns without calling ColorCells here;
            // otherwise the cells are colored at once.
            if (bidData.RecalculateAvailable())
            {
                ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(() => { bidData.RecalculateAllFormulas(); }, bidData.ModelessDomainName);
                return;
            }
            bidData.ColorCells();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(FormBidData));
            this.bidData = new UcBidData();
            this.SuspendLayout();
            // 
            // bidData
            // 
            this.bidData.AllowMultiCategory = true;
            this.bidData.Dock = DockStyle.Fill;
            this.bidData.DocumentHolder = null;
            this.bidData.Location = new Point(6, 6);
            this.bidData.Margin = new Padding(15);
            this.bidData.Name = "bidData";
            this.bidData.Size = new Size(919, 340);
            this.bidData.TabIndex = 0;
            this.bidData.TreeViewRootName = null;
            // 
            // FormBidData
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(931, 352);
            this.Controls.Add(this.bidData);
            this.Icon = (Icon)resources.GetObject("$this.Icon");
            this.Location = new Point(100, 100);
            this.MinimumSize = new Size(603, 184);
            this.Name = "FormBidData";
            this.Padding = new Padding(6);
            this.StartPosition = FormStartPosition.Manual;
            this.Text = "BID Data";
            this.FormClosing += new FormClosingEventHandler(this.FormBidData_FormClosing);
            this.Load += new EventHandler(this.FormBidData_Load);
            this.Shown += new EventHandler(this.FormBidData_Shown);
            this.ResumeLayout(false);
        }
    }
}
