/*
 * Lays out the BID data control and binds its events. A split container holds the tree and
 * grouping button on one side and the grid with its row of four buttons on the other. A dynamic
 * panel sits above it, and a strip below holds the item count label and OK/Cancel. Each button
 * handler logs a start entry, runs its task synchronously on the UI thread, then logs completion.
 * The grid and tree handlers here renumber row headers, prepare list-valued cells for editing and
 * build the tree's right-click commands.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Threading;

using Tallenex;
using Tallenex.Mui;

using Autodesk.Revit;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB.Mechanical;

using TelveTor.ElementUtils.StorageClasses;

using AcME = TelveTor.ElementExtentions;
using AcMU = TelveTor.ElementUtils;

namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    using Settings = ZenneNia.Extentions.Properties.Settings;
    using Resources = ZenneNia.Extentions.Properties.Resources;

    public partial class UcBidData : UserControl
    {		
        /// <summary>
        /// Every container's layout is suspended while its properties are set and resumed at the
        /// end. The Click handlers and the grid and tree events are bound here to the handlers
        /// below.
        /// </summary>
        private void InitializeComponent()
        {
            this.splitContainerTreeAndDataGridView = new System.Windows.Forms.SplitContainer();
            this.tableLayoutPanelTree = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanelGrouping = new System.Windows.Forms.TableLayoutPanel();
            this.buttonConfigureGrouping = new System.Windows.Forms.Button();
            this.treeView = new System.Windows.Forms.TreeView();
            this.tableLayoutPanelLeftSide = new System.Windows.Forms.TableLayoutPanel();
            this.dataGridView = new System.Windows.Forms.DataGridView();
            this.tableLayoutPanelButtons = new System.Windows.Forms.TableLayoutPanel();
            this.buttonExport2Excel = new System.Windows.Forms.Button();
            this.buttonDrawTable = new System.Windows.Forms.Button();
            this.buttonSelectParameters = new System.Windows.Forms.Button();
            this.buttonSelectCategories = new System.Windows.Forms.Button();
            this.tableLayoutPanelMainControl = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanelBottomStrip = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanelOKCancel = new System.Windows.Forms.TableLayoutPanel();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.labelSelectedItems = new System.Windows.Forms.Label();
            this.tableLayoutPanelDynamic = new System.Windows.Forms.TableLayoutPanel();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerTreeAndDataGridView)).BeginInit();
            this.splitContainerTreeAndDataGridView.Panel1.SuspendLayout();
            this.splitContainerTreeAndDataGridView.Panel2.SuspendLayout();
            this.splitContainerTreeAndDataGridView.SuspendLayout();
            this.tableLayoutPanelTree.SuspendLayout();
            this.tableLayoutPanelGrouping.SuspendLayout();
            this.tableLayoutPanelLeftSide.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView)).BeginInit();
            this.tableLayoutPanelButtons.SuspendLayout();
            this.tableLayoutPanelMainControl.SuspendLayout();
            this.tableLayoutPanelBottomStrip.SuspendLayout();
            this.tableLayoutPanelOKCancel.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainerTreeAndDataGridView
            // 
            this.splitContainerTreeAndDataGridView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainerTreeAndDataGridView.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainerTreeAndDataGridView.Location = new System.Drawing.Point(0, 0);
            this.splitContainerTreeAndDataGridView.Margin = new System.Windows.Forms.Padding(0);
            this.splitContainerTreeAndDataGridView.Name = "splitContainerTreeAndDataGridView";
            this.splitContainerTreeAndDataGridView.Panel1.Controls.Add(this.tableLayoutPanelTree);
            this.splitContainerTreeAndDataGridView.Panel2.Controls.Add(this.tableLayoutPanelLeftSide);
            this.splitContainerTreeAndDataGridView.Size = new System.Drawing.Size(748, 342);
            this.splitContainerTreeAndDataGridView.SplitterDistance = 177;
            this.splitContainerTreeAndDataGridView.TabIndex = 0;
            // 
            // tableLayoutPanelTree
            // 
            this.tableLayoutPanelTree.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelTree.ColumnCount = 1;
            this.tableLayoutPanelTree.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelTree.Controls.Add(this.tableLayoutPanelGrouping, 0, 1);
            this.tableLayoutPanelTree.Controls.Add(this.treeView, 0, 0);
            this.tableLayoutPanelTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelTree.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelTree.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelTree.Name = "tableLayoutPanelTree";
            this.tableLayoutPanelTree.RowCount = 2;
            this.tableLayoutPanelTree.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelTree.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelTree.Size = new System.Drawing.Size(177, 342);
            this.tableLayoutPanelTree.TabIndex = 0;
            // 
            // tableLayoutPanelGrouping
            // 
            this.tableLayoutPanelGrouping.AutoSize = true;
            this.tableLayoutPanelGrouping.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelGrouping.ColumnCount = 1;
            this.tableLayoutPanelGrouping.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelGrouping.Controls.Add(this.buttonConfigureGrouping, 0, 0);
            this.tableLayoutPanelGrouping.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelGrouping.Location = new System.Drawing.Point(0, 313);
            this.tableLayoutPanelGrouping.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelGrouping.Name = "tableLayoutPanelGrouping";
            this.tableLayoutPanelGrouping.RowCount = 1;
            this.tableLayoutPanelGrouping.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelGrouping.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tableLayoutPanelGrouping.Size = new System.Drawing.Size(177, 29);
            this.tableLayoutPanelGrouping.TabIndex = 0;
            // 
            // buttonConfigureGrouping
            // 
            this.buttonConfigureGrouping.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.buttonConfigureGrouping.AutoSize = true;
            this.buttonConfigureGrouping.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonConfigureGrouping.Location = new System.Drawing.Point(3, 3);
            this.buttonConfigureGrouping.MinimumSize = new System.Drawing.Size(80, 23);
            this.buttonConfigureGrouping.Name = "buttonConfigureGrouping";
            this.buttonConfigureGrouping.Size = new System.Drawing.Size(108, 23);
            this.buttonConfigureGrouping.TabIndex = 0;
            this.buttonConfigureGrouping.Text = "Configure Grouping";
            this.buttonConfigureGrouping.UseVisualStyleBackColor = true;
            this.buttonConfigureGrouping.Click += new System.EventHandler(this.buttonConfigureGrouping_Click);
            // 
            // treeView
            // 
            this.treeView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.treeView.HideSelection = false;
            this.treeView.Location = new System.Drawing.Point(3, 3);
            this.treeView.Name = "treeView";
            this.treeView.Size = new System.Drawing.Size(171, 307);
            this.treeView.TabIndex = 1;
            this.treeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeView_AfterSelect);
            this.treeView.MouseClick += new System.Windows.Forms.MouseEventHandler(this.treeView_MouseClick);
            // 
            // tableLayoutPanelLeftSide
            // 
            this.tableLayoutPanelLeftSide.ColumnCount = 2;
            this.tableLayoutPanelLeftSide.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelLeftSide.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelLeftSide.Controls.Add(this.dataGridView, 0, 0);
            this.tableLayoutPanelLeftSide.Controls.Add(this.tableLayoutPanelButtons, 0, 1);
            this.tableLayoutPanelLeftSide.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelLeftSide.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelLeftSide.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelLeftSide.Name = "tableLayoutPanelLeftSide";
            this.tableLayoutPanelLeftSide.RowCount = 2;
            this.tableLayoutPanelLeftSide.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelLeftSide.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelLeftSide.Size = new System.Drawing.Size(567, 342);
            this.tableLayoutPanelLeftSide.TabIndex = 0;
            // 
            // dataGridView
            // 
            this.dataGridView.AllowUserToAddRows = false;
            this.dataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dataGridView.Location = new System.Drawing.Point(3, 3);
            this.dataGridView.Name = "dataGridView";
            this.dataGridView.Size = new System.Drawing.Size(561, 307);
            this.dataGridView.TabIndex = 1;
            this.dataGridView.DataSourceChanged += new System.EventHandler(this.dataGridView_DataSourceChanged);
            this.dataGridView.CellBeginEdit += new System.Windows.Forms.DataGridViewCellCancelEventHandler(this.dataGridView_CellBeginEdit);
            this.dataGridView.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridView_CellDoubleClick);
            this.dataGridView.CellValidating += new System.Windows.Forms.DataGridViewCellValidatingEventHandler(this.dataGridView_CellValidating);
            this.dataGridView.CellValueChanged += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridView_CellValueChanged);
            this.dataGridView.RowsAdded += new System.Windows.Forms.DataGridViewRowsAddedEventHandler(this.dataGridView_RowsAdded);
            this.dataGridView.RowsRemoved += new System.Windows.Forms.DataGridViewRowsRemovedEventHandler(this.dataGridView_RowsRemoved);
            this.dataGridView.Sorted += new System.EventHandler(this.dataGridView_Sorted);
            // 
            // tableLayoutPanelButtons
            // 
            this.tableLayoutPanelButtons.AutoSize = true;
            this.tableLayoutPanelButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelButtons.ColumnCount = 5;
            this.tableLayoutPanelLeftSide.SetColumnSpan(this.tableLayoutPanelButtons, 2);
            this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelButtons.Controls.Add(this.buttonExport2Excel, 0, 0);
            this.tableLayoutPanelButtons.Controls.Add(this.buttonDrawTable, 1, 0);
            this.tableLayoutPanelButtons.Controls.Add(this.buttonSelectParameters, 2, 0);
            this.tableLayoutPanelButtons.Controls.Add(this.buttonSelectCategories, 3, 0);
            this.tableLayoutPanelButtons.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelButtons.Location = new System.Drawing.Point(0, 313);
            this.tableLayoutPanelButtons.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelButtons.Name = "tableLayoutPanelButtons";
            this.tableLayoutPanelButtons.RowCount = 1;
            this.tableLayoutPanelButtons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelButtons.Size = new System.Drawing.Size(567, 29);
            this.tableLayoutPanelButtons.TabIndex = 0;
            // 
            // buttonExport2Excel
            // 
            this.buttonExport2Excel.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.buttonExport2Excel.AutoSize = true;
            this.buttonExport2Excel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonExport2Excel.Location = new System.Drawing.Point(3, 3);
            this.buttonExport2Excel.MinimumSize = new System.Drawing.Size(80, 23);
            this.buttonExport2Excel.Name = "buttonExport2Excel";
            this.buttonExport2Excel.Size = new System.Drawing.Size(88, 23);
            this.buttonExport2Excel.TabIndex = 0;
            this.buttonExport2Excel.Text = "Export to Excel";
            this.buttonExport2Excel.UseVisualStyleBackColor = true;
            this.buttonExport2Excel.Click += new System.EventHandler(this.buttonExport2Excel_Click);
            // 
            // buttonDrawTable
            // 
            this.buttonDrawTable.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.buttonDrawTable.AutoSize = true;
            this.buttonDrawTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonDrawTable.Location = new System.Drawing.Point(97, 3);
            this.buttonDrawTable.MinimumSize = new System.Drawing.Size(80, 23);
            this.buttonDrawTable.Name = "buttonDrawTable";
            this.buttonDrawTable.Size = new System.Drawing.Size(80, 23);
            this.buttonDrawTable.TabIndex = 0;
            this.buttonDrawTable.Text = "Draw Table";
            this.buttonDrawTable.UseVisualStyleBackColor = true;
            this.buttonDrawTable.Click += new System.EventHandler(this.buttonDrawTable_Click);
            // 
            // buttonSelectParameters
            // 
            this.buttonSelectParameters.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.buttonSelectParameters.AutoSize = true;
            this.buttonSelectParameters.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonSelectParameters.Location = new System.Drawing.Point(183, 3);
            this.buttonSelectParameters.MinimumSize = new System.Drawing.Size(80, 23);
            this.buttonSelectParameters.Name = "buttonSelectParameters";
            this.buttonSelectParameters.Size = new System.Drawing.Size(103, 23);
            this.buttonSelectParameters.TabIndex = 1;
            this.buttonSelectParameters.Text = "Select Parameters";
            this.buttonSelectParameters.UseVisualStyleBackColor = true;
            this.buttonSelectParameters.Click += new System.EventHandler(this.buttonSelectParameters_Click);
            // 
            // buttonSelectCategories
            // 
            this.buttonSelectCategories.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.buttonSelectCategories.AutoSize = true;
            this.buttonSelectCategories.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonSelectCategories.Location = new System.Drawing.Point(292, 3);
            this.buttonSelectCategories.MinimumSize = new System.Drawing.Size(80, 23);
            this.buttonSelectCategories.Name = "buttonSelectCategories";
            this.buttonSelectCategories.Size = new System.Drawing.Size(100, 23);
            this.buttonSelectCategories.TabIndex = 1;
            this.buttonSelectCategories.Text = "Select Categories";
            this.buttonSelectCategories.UseVisualStyleBackColor = true;
            this.buttonSelectCategories.Click += new System.EventHandler(this.buttonSelectCategories_Click);
            // 
            // tableLayoutPanelMainControl
            // 
            this.tableLayoutPanelMainControl.ColumnCount = 1;
            this.tableLayoutPanelMainControl.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelMainControl.Controls.Add(this.splitContainerTreeAndDataGridView, 0, 2);
            this.tableLayoutPanelMainControl.Controls.Add(this.tableLayoutPanelBottomStrip, 0, 3);
            this.tableLayoutPanelMainControl.Controls.Add(this.tableLayoutPanelDynamic, 0, 1);
            this.tableLayoutPanelMainControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelMainControl.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelMainControl.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelMainControl.Name = "tableLayoutPanelMainControl";
            this.tableLayoutPanelMainControl.RowCount = 4;
            this.tableLayoutPanelMainControl.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMainControl.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMainControl.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelMainControl.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMainControl.Size = new System.Drawing.Size(748, 371);
            this.tableLayoutPanelMainControl.TabIndex = 1;
            // 
            // tableLayoutPanelBottomStrip
            // 
            this.tableLayoutPanelBottomStrip.AutoSize = true;
            this.tableLayoutPanelBottomStrip.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelBottomStrip.ColumnCount = 3;
            this.tableLayoutPanelBottomStrip.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelBottomStrip.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelBottomStrip.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelBottomStrip.Controls.Add(this.tableLayoutPanelOKCancel, 2, 0);
            this.tableLayoutPanelBottomStrip.Controls.Add(this.labelSelectedItems, 0, 0);
            this.tableLayoutPanelBottomStrip.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelBottomStrip.Location = new System.Drawing.Point(0, 342);
            this.tableLayoutPanelBottomStrip.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelBottomStrip.Name = "tableLayoutPanelBottomStrip";
            this.tableLayoutPanelBottomStrip.RowCount = 1;
            this.tableLayoutPanelBottomStrip.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelBottomStrip.Size = new System.Drawing.Size(748, 29);
            this.tableLayoutPanelBottomStrip.TabIndex = 1;
            // 
            // tableLayoutPanelOKCancel
            // 
            this.tableLayoutPanelOKCancel.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.tableLayoutPanelOKCancel.AutoSize = true;
            this.tableLayoutPanelOKCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelOKCancel.ColumnCount = 2;
            this.tableLayoutPanelOKCancel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelOKCancel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelOKCancel.Controls.Add(this.buttonOK, 0, 0);
            this.tableLayoutPanelOKCancel.Controls.Add(this.buttonCancel, 1, 0);
            this.tableLayoutPanelOKCancel.Location = new System.Drawing.Point(576, 0);
            this.tableLayoutPanelOKCancel.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelOKCancel.Name = "tableLayoutPanelOKCancel";
            this.tableLayoutPanelOKCancel.RowCount = 1;
            this.tableLayoutPanelOKCancel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelOKCancel.Size = new System.Drawing.Size(172, 29);
            this.tableLayoutPanelOKCancel.TabIndex = 1;
            // 
            // buttonOK
            // 
            this.buttonOK.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.buttonOK.AutoSize = true;
            this.buttonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonOK.Location = new System.Drawing.Point(3, 3);
            this.buttonOK.MinimumSize = new System.Drawing.Size(80, 23);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(80, 23);
            this.buttonOK.TabIndex = 0;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.buttonCancel.AutoSize = true;
            this.buttonCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.buttonCancel.Location = new System.Drawing.Point(89, 3);
            this.buttonCancel.MinimumSize = new System.Drawing.Size(80, 23);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(80, 23);
            this.buttonCancel.TabIndex = 1;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
            // 
            // labelSelectedItems
            // 
            this.labelSelectedItems.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelSelectedItems.AutoSize = true;
            this.labelSelectedItems.Location = new System.Drawing.Point(3, 8);
            this.labelSelectedItems.Name = "labelSelectedItems";
            this.labelSelectedItems.Size = new System.Drawing.Size(40, 13);
            this.labelSelectedItems.TabIndex = 0;
            this.labelSelectedItems.Text = "0 items";
            this.labelSelectedItems.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // tableLayoutPanelDynamic
            // 
            this.tableLayoutPanelDynamic.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.tableLayoutPanelDynamic.AutoSize = true;
            this.tableLayoutPanelDynamic.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelDynamic.ColumnCount = 1;
            this.tableLayoutPanelDynamic.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelDynamic.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelDynamic.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelDynamic.Name = "tableLayoutPanelDynamic";
            this.tableLayoutPanelDynamic.RowCount = 1;
            this.tableLayoutPanelDynamic.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelDynamic.Size = new System.Drawing.Size(0, 0);
            this.tableLayoutPanelDynamic.TabIndex = 2;
            // 
            // UcBidData
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanelMainControl);
            this.Name = "UcBidData";
            this.Size = new System.Drawing.Size(748, 371);
            this.splitContainerTreeAndDataGridView.Panel1.ResumeLayout(false);
            this.splitContainerTreeAndDataGridView.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerTreeAndDataGridView)).EndInit();
            this.splitContainerTreeAndDataGridView.ResumeLayout(false);
            this.tableLayoutPanelTree.ResumeLayout(false);
            this.tableLayoutPanelTree.PerformLayout();
            this.tableLayoutPanelGrouping.ResumeLayout(false);
            this.tableLayoutPanelGrouping.PerformLayout();
            this.tableLayoutPanelLeftSide.ResumeLayout(false);
            this.tableLayoutPanelLeftSide.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView)).EndInit();
            this.tableLayoutPanelButtons.ResumeLayout(false);
            this.tableLayoutPanelButtons.PerformLayout();
            this.tableLayoutPanelMainControl.ResumeLayout(false);
            this.tableLayoutPanelMainControl.PerformLayout();
            this.tableLayoutPanelBottomStrip.ResumeLayout(false);
            this.tableLayoutPanelBottomStrip.PerformLayout();
            this.tableLayoutPanelOKCancel.ResumeLayout(false);
            this.tableLayoutPanelOKCancel.PerformLayout();
            this.ResumeLayout(false);
        }

        private void buttonRecalculate_Click(object sender, EventArgs e)
        {            
            // The delegate is invoked directly, not on a new thread, so the work runs
            // synchronously on the UI thread and the "Completed" entry is logged only after it
            // returns.
            ThreadStart task = new ThreadStart(RecalculateAllFormulas);
            MuiManager.WriteLogMessage("Recalculating Formulas Started from Bid GUI");
            task();
            MuiManager.WriteLogMessage("Recalculating Formulas Completed from Bid GUI");
	    }
        void meuItemDeleteRows_Click(object sender, EventArgs e)
        {            
            // The lambda captures sender and e, so the task gets the original event arguments.
            ThreadStart task = delegate { meuItemDeleteRows_ClickTask(sender, e);};
            MuiManager.WriteLogMessage("Deleting rows Started from Bid GUI");
            task();
            MuiManager.WriteLogMessage("Deleting rows Completed from Bid GUI");
            // Formulas are recalculated after the delete task has returned, so totals reflect the
            // rows that remain.
            RecalculateAllFormulas();
        }

                
		/// <summary>
		/// The document save handlers only write a log entry.
		/// </summary>
		void document_DocumentSaving(object sender, Autodesk.Revit.DB.Events.DocumentSavingEventArgs e)
		{
            MuiManager.WriteLogMessage("Document Saving");
		}
		void document_DocumentSaved(object sender, Autodesk.Revit.DB.Events.DocumentSavedEventArgs e)
		{
            MuiManager.WriteLogMessage("Document Saved");
		}
        private void dataGridView_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            // Reads the cell at e.ColumnIndex and e.RowIndex.
            var selectedCell = dataGridView[e.ColumnIndex, e.RowIndex];
            if (selectedCell.Value is List<string>)
            {
                // List-valued string cells edit through a combo box; its text starts at the first
                // entry of the list.
                var editingControl = dataGridView.EditingControl as ComboBox;
                if (editingControl != null)
                    editingControl.Text = ((List<string>)selectedCell.Value)[0];
            }
            else if (selectedCell.Value is List<double>)
            {                
                // Replaces the list with its first number, formatted for editing with the cell's
                // inherited format.
                selectedCell.Value = ((List<double>)selectedCell.Value)[0].ToString(selectedCell.InheritedStyle.Format);
            }
        }
        string[] currentArrayForSortMark;

        private void dataGridView_RowsAdded(object sender, DataGridViewRowsAddedEventArgs e)
        {
            int count = 0;
            
            // Row headers are renumbered from 1 over the whole grid on every add, e.g. three rows
            // get "1", "2", "3".
            foreach (DataGridViewRow row in dataGridView.Rows)
            {
                row.HeaderCell.Value = ++count + "";
            }
        }
        private void RowsAddedTask(object sender, DataGridViewRowsAddedEventArgs e)
        {                  
            // AllowUserToAddRows is false, so the last row is a real data row. The four values
            // fill the first four columns in order: date, time, document title, user name.
            dataGridView.Rows[dataGridView.Rows.Count - 1].SetValues(new object[] {DateTime.Now.ToShortDateString(), DateTime.Now.ToShortTimeString(), 
                                                                                   document.Title, Environment.UserName});
 }
        /// <summary>
        /// Removing rows only logs; row headers are renumbered only when rows are added.
        /// </summary>
        private void dataGridView_RowsRemoved(object sender, DataGridViewRowsRemovedEventArgs e)
        {
            MuiManager.WriteLogMessage("Row removed");
        }

        private void dataGridView_DataSourceChanged(object sender, EventArgs e)
        {
        }


        /// <summary>
        /// Each selection change rearranges the grid for the newly selected node, passing the tree
        /// event through.
        /// </summary>
        private void treeView_AfterSelect(object sender, TreeViewEventArgs e)
        {
            ArrangeDataWithoutGrouping(sender, e);
        }
        /// <summary>
        /// The task takes its arguments in the opposite order to this method.
        /// </summary>
        public void SetValuesForElementsAndParameter(List<ElementParameterAndObject> elementsToModify, string paramName)
        {
            SetValuesForElementsAndParameter_Task(paramName, elementsToModify);
            MuiManager.WriteLogMessage("Manually Set Values Completed from Bid GUI");
        }
        /// <summary>
        /// If the task throws, the completion entry is not written. An early return inside the
        /// task, such as a cancelled dialog, still logs completion.
        /// </summary>
        private void buttonExport2Excel_Click(object sender, EventArgs e)
        {
            ThreadStart task = buttonExport2Excel_ClickTask;
            MuiManager.WriteLogMessage("Export to Excel Started from Bid GUI");
            task();
            MuiManager.WriteLogMessage("Export to Excel Completed from Bid GUI");
        }
        private void buttonDrawTable_Click(object sender, EventArgs e)
        {
            ThreadStart task = buttonDrawTable_ClickTask;
            MuiManager.WriteLogMessage("Draw Table Started from Bid GUI");
            task();
            MuiManager.WriteLogMessage("Draw Table Completed from Bid GUI");
        }
        private void buttonSelectParameters_Click(object sender, EventArgs e)
        {
            ThreadStart task = buttonSelectParameters_ClickTask;
            MuiManager.WriteLogMessage("Select Parameters Started from Bid GUI");
            task();
            MuiManager.WriteLogMessage("Select Parameters Completed from Bid GUI");
        }
        private void buttonSelectCategories_Click(object sender, EventArgs e)
        {
            ThreadStart task = buttonSelectCategories_ClickTask;
            MuiManager.WriteLogMessage("Select Categories Started from Bid GUI");
            task();
            MuiManager.WriteLogMessage("Select Categories Completed from Bid GUI");
        }
        /// <summary>
        /// This button runs buttonGrouping_ClickTask, whose name differs from the button's.
        /// </summary>
        private void buttonConfigureGrouping_Click(object sender, EventArgs e)
        {
            ThreadStart task = buttonGrouping_ClickTask;
            MuiManager.WriteLogMessage("Configure Grouping Started from Bid GUI");
            task();
            MuiManager.WriteLogMessage("Configure Grouping Completed from Bid GUI");
        }
        private void treeView_MouseClick(object sender, MouseEventArgs e)
        {
            var elementTreeView = (TreeView)sender;
            // A new menu is built on every click, but it is shown only on a right click.
            var contextMenuStrip = new ContextMenuStrip();
            if (e.Button == MouseButtons.Right)
            {
                // A right click does not change SelectedNode in a WinForms TreeView, so the
                // commands act on the node last selected, which may not be the one under the
                // cursor.
                var selectedNode = elementTreeView.SelectedNode;

                // Only non-root nodes get a menu; root nodes have no parent text to compare.
                if(selectedNode != null && selectedNode.Parent != null)
                {
                    // Children of the phase group get the four heat-gain commands, and the menu
                    // opens at the cursor.
                    if (selectedNode.Parent.Text == Settings.Default.GroupByPhase)
                    {
                        contextMenuStrip.Items.Add(Resources.SetMaxHeatGainPerSqFt, null, MaxHeatGainPerSqFt_Click);
                        contextMenuStrip.Items.Add(Resources.SetMinHeatGainPerSqFt, null, MinHeatGainPerSqFt_Click);
                        contextMenuStrip.Items.Add(Resources.SetMaxHeatGainPerCfm, null, MaxHeatGainPerCfm_Click);
                        contextMenuStrip.Items.Add(Resources.SetMinHeatGainPerCfm, null, MinHeatGainPerCfm_Click);
                        contextMenuStrip.Show(Cursor.Position);
                    }

                    // A child of the zone node runs SetZones_Click at once and shows no menu.
                    if(selectedNode.Parent.Text == Settings.Default.SetZone) 
                        SetZones_Click(selectedNode);
                }
            }
        }
                       
		void dataGridView_SelectionChanged(object sender, EventArgs e)
		{
		}
	}
}
