<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAnalyseQuantity
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			FormSettingsManager.SaveFormData(Me)

			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.dgData = New System.Windows.Forms.DataGridView()
        Me.cmFilter = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miSelectColumn = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFilterBySelectedData = New System.Windows.Forms.ToolStripMenuItem()
        Me.miDistinctFilter = New System.Windows.Forms.ToolStripMenuItem()
        Me.miRemoveFilter = New System.Windows.Forms.ToolStripMenuItem()
        Me.miRefreshView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.miSelectElements = New System.Windows.Forms.ToolStripMenuItem()
        Me.miShowSelectedElements = New System.Windows.Forms.ToolStripMenuItem()
        Me.miIsolateSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.miUnhideElements = New System.Windows.Forms.ToolStripMenuItem()
        Me.tvFilterData = New System.Windows.Forms.TreeView()
        Me.cmTest = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miArrayFields = New System.Windows.Forms.ToolStripMenuItem()
        Me.ArrayTableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.miArrayTableFiltered = New System.Windows.Forms.ToolStripMenuItem()
        Me.miArrayFromForm = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.buttonConfigureGrouping = New System.Windows.Forms.Button()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.buttonExport2Excel = New System.Windows.Forms.Button()
        Me.buttonSelectCategory = New System.Windows.Forms.Button()
        Me.buttonUpdateLegend = New System.Windows.Forms.Button()
        Me.buttonDrawTable = New System.Windows.Forms.Button()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.buttonAdjustView = New System.Windows.Forms.Button()
        Me.topPanel = New System.Windows.Forms.Panel()
        Me.tlpTop = New System.Windows.Forms.TableLayoutPanel()
        Me.labelNumberOfRows = New System.Windows.Forms.Label()
        Me.labeNumberOfRowsValue = New System.Windows.Forms.Label()
        Me.checkBoxDynamicSectionBox = New System.Windows.Forms.CheckBox()
        Me.labelElements = New System.Windows.Forms.Label()
        CType(Me.dgData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmFilter.SuspendLayout()
        Me.cmTest.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.topPanel.SuspendLayout()
        Me.tlpTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgData
        '
        Me.dgData.AllowUserToAddRows = False
        Me.dgData.AllowUserToDeleteRows = False
        Me.dgData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgData.ContextMenuStrip = Me.cmFilter
        Me.dgData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgData.Location = New System.Drawing.Point(3, 3)
        Me.dgData.Name = "dgData"
        Me.dgData.ReadOnly = True
        Me.dgData.Size = New System.Drawing.Size(583, 365)
        Me.dgData.TabIndex = 0
        '
        'cmFilter
        '
        Me.cmFilter.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miSelectColumn, Me.miFilterBySelectedData, Me.miDistinctFilter, Me.miRemoveFilter, Me.miRefreshView, Me.ToolStripSeparator1, Me.miSelectElements, Me.miShowSelectedElements, Me.miIsolateSelected, Me.miUnhideElements})
        Me.cmFilter.Name = "cmFilter"
        Me.cmFilter.Size = New System.Drawing.Size(267, 208)
        '
        'miSelectColumn
        '
        Me.miSelectColumn.Name = "menuItemSelectColumn"
        Me.miSelectColumn.Size = New System.Drawing.Size(190, 22)
        Me.miSelectColumn.Text = "Select Column"
        '
        'miFilterBySelectedData
        '
        Me.miFilterBySelectedData.Name = "menuItemFilterBySelectedData"
        Me.miFilterBySelectedData.Size = New System.Drawing.Size(190, 22)
        Me.miFilterBySelectedData.Text = "Filter By Selected Data"
        '
        'miDistinctFilter
        '
        Me.miDistinctFilter.Name = "menuItemDistinctValues"
        Me.miDistinctFilter.Size = New System.Drawing.Size(192, 22)
        Me.miDistinctFilter.Text = "Distinct Values in Column"
        '
        'miRemoveFilter
        '
        Me.miRemoveFilter.Name = "menuItemRemoveFilter"
        Me.miRemoveFilter.Size = New System.Drawing.Size(190, 22)
        Me.miRemoveFilter.Text = "Remove Filter"
        '
        'miRefreshView
        '
        Me.miRefreshView.Name = "menuItemRefreshView"
        Me.miRefreshView.Size = New System.Drawing.Size(190, 22)
        Me.miRefreshView.Text = "Refresh View"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(187, 6)
        '
        'miSelectElements
        '
        Me.miSelectElements.Name = "menuItemShowElementById"
        Me.miSelectElements.Size = New System.Drawing.Size(192, 22)
        Me.miSelectElements.Text = "Select Elements in Model"
        Me.miSelectElements.Visible = False
        '
        'miShowSelectedElements
        '
        Me.miShowSelectedElements.Name = "menuItemShowSelectedElements"
        Me.miShowSelectedElements.Size = New System.Drawing.Size(192, 22)
        Me.miShowSelectedElements.Text = "Show by Element ID"
        Me.miShowSelectedElements.Visible = False
        '
        'miIsolateSelected
        '
        Me.miIsolateSelected.Name = "menuItemIsolateSelectedElementsInActiveView"
        Me.miIsolateSelected.Size = New System.Drawing.Size(266, 22)
        Me.miIsolateSelected.Text = "Isolate Selected Elements in Active View"
        '
        'miUnhideElements
        '
        Me.miUnhideElements.Name = "menuItemUnhideHiddenElements"
        Me.miUnhideElements.Size = New System.Drawing.Size(266, 22)
        Me.miUnhideElements.Text = "Unhide Hidden Elements"
        '
        'tvFilterData
        '
        Me.tvFilterData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvFilterData.FullRowSelect = True
        Me.tvFilterData.HideSelection = False
        Me.tvFilterData.Location = New System.Drawing.Point(3, 3)
        Me.tvFilterData.Name = "tvFilterData"
        Me.tvFilterData.Size = New System.Drawing.Size(137, 365)
        Me.tvFilterData.TabIndex = 1
        '
        'cmTest
        '
        Me.cmTest.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miArrayFields, Me.ArrayTableToolStripMenuItem, Me.miArrayTableFiltered, Me.miArrayFromForm})
        Me.cmTest.Name = "cmTest"
        Me.cmTest.Size = New System.Drawing.Size(170, 92)
        '
        'miArrayFields
        '
        Me.miArrayFields.Name = "miArrayFields"
        Me.miArrayFields.Size = New System.Drawing.Size(169, 22)
        Me.miArrayFields.Text = "Array Fields"
        '
        'ArrayTableToolStripMenuItem
        '
        Me.ArrayTableToolStripMenuItem.Name = "ArrayTableToolStripMenuItem"
        Me.ArrayTableToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.ArrayTableToolStripMenuItem.Text = "Array Table"
        '
        'miArrayTableFiltered
        '
        Me.miArrayTableFiltered.Name = "miArrayTableFiltered"
        Me.miArrayTableFiltered.Size = New System.Drawing.Size(169, 22)
        Me.miArrayTableFiltered.Text = "Array Table Filtered"
        '
        'miArrayFromForm
        '
        Me.miArrayFromForm.Name = "miArrayFromForm"
        Me.miArrayFromForm.Size = New System.Drawing.Size(169, 22)
        Me.miArrayFromForm.Text = "Array from Form"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(12, 35)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TableLayoutPanel1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TableLayoutPanel2)
        Me.SplitContainer1.Size = New System.Drawing.Size(736, 406)
        Me.SplitContainer1.SplitterDistance = 143
        Me.SplitContainer1.TabIndex = 4
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.tvFilterData, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(143, 406)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.AutoSize = True
        Me.Panel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Panel1.Controls.Add(Me.buttonConfigureGrouping)
        Me.Panel1.Location = New System.Drawing.Point(3, 374)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(114, 29)
        Me.Panel1.TabIndex = 2
        '
        'buttonConfigureGrouping
        '
        Me.buttonConfigureGrouping.AutoSize = True
        Me.buttonConfigureGrouping.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonConfigureGrouping.Location = New System.Drawing.Point(3, 3)
        Me.buttonConfigureGrouping.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonConfigureGrouping.Name = "buttonConfigureGrouping"
        Me.buttonConfigureGrouping.Size = New System.Drawing.Size(108, 23)
        Me.buttonConfigureGrouping.TabIndex = 31
        Me.buttonConfigureGrouping.Text = "Configure Grouping"
        Me.buttonConfigureGrouping.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.dgData, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.TableLayoutPanel4, 0, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(589, 406)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.TableLayoutPanel4.AutoSize = True
        Me.TableLayoutPanel4.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel4.ColumnCount = 4
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel4.Controls.Add(Me.buttonExport2Excel, 0, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.buttonSelectCategory, 3, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.buttonUpdateLegend, 2, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.buttonDrawTable, 1, 0)
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(3, 374)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 1
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(373, 29)
        Me.TableLayoutPanel4.TabIndex = 2
        '
        'buttonExport2Excel
        '
        Me.buttonExport2Excel.AutoSize = True
        Me.buttonExport2Excel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonExport2Excel.Location = New System.Drawing.Point(3, 3)
        Me.buttonExport2Excel.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonExport2Excel.Name = "buttonExport2Excel"
        Me.buttonExport2Excel.Size = New System.Drawing.Size(88, 23)
        Me.buttonExport2Excel.TabIndex = 0
        Me.buttonExport2Excel.Text = "btExport2Excel"
        Me.buttonExport2Excel.UseVisualStyleBackColor = True
        '
        'buttonSelectCategory
        '
        Me.buttonSelectCategory.AutoSize = True
        Me.buttonSelectCategory.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonSelectCategory.Location = New System.Drawing.Point(278, 3)
        Me.buttonSelectCategory.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonSelectCategory.Name = "buttonSelectCategory"
        Me.buttonSelectCategory.Size = New System.Drawing.Size(92, 23)
        Me.buttonSelectCategory.TabIndex = 30
        Me.buttonSelectCategory.Text = "Select Category"
        Me.buttonSelectCategory.UseVisualStyleBackColor = True
        '
        'buttonUpdateLegend
        '
        Me.buttonUpdateLegend.AutoSize = True
        Me.buttonUpdateLegend.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonUpdateLegend.Enabled = False
        Me.buttonUpdateLegend.Location = New System.Drawing.Point(181, 3)
        Me.buttonUpdateLegend.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonUpdateLegend.Name = "buttonUpdateLegend"
        Me.buttonUpdateLegend.Size = New System.Drawing.Size(91, 23)
        Me.buttonUpdateLegend.TabIndex = 29
        Me.buttonUpdateLegend.Text = "Update Legend"
        '
        'buttonDrawTable
        '
        Me.buttonDrawTable.AutoSize = True
        Me.buttonDrawTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonDrawTable.Location = New System.Drawing.Point(97, 3)
        Me.buttonDrawTable.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonDrawTable.Name = "buttonDrawTable"
        Me.buttonDrawTable.Size = New System.Drawing.Size(78, 23)
        Me.buttonDrawTable.TabIndex = 0
        Me.buttonDrawTable.Text = "btDrawTable"
        Me.buttonDrawTable.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel3.AutoSize = True
        Me.TableLayoutPanel3.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel3.ColumnCount = 2
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.Controls.Add(Me.buttonOK, 1, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.buttonAdjustView, 0, 0)
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(591, 409)
        Me.TableLayoutPanel3.Margin = New System.Windows.Forms.Padding(6)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 1
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(154, 29)
        Me.TableLayoutPanel3.TabIndex = 1
        '
        'buttonOK
        '
        Me.buttonOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonOK.AutoSize = True
        Me.buttonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonOK.Location = New System.Drawing.Point(81, 3)
        Me.buttonOK.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(70, 23)
        Me.buttonOK.TabIndex = 32
        Me.buttonOK.Text = "Cancel"
        Me.buttonOK.UseVisualStyleBackColor = True
        '
        'buttonAdjustView
        '
        Me.buttonAdjustView.AutoSize = True
        Me.buttonAdjustView.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonAdjustView.Location = New System.Drawing.Point(3, 3)
        Me.buttonAdjustView.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonAdjustView.Name = "buttonAdjustView"
        Me.buttonAdjustView.Size = New System.Drawing.Size(72, 23)
        Me.buttonAdjustView.TabIndex = 29
        Me.buttonAdjustView.Text = "Adjust View"
        '
        'topPanel
        '
        Me.topPanel.Controls.Add(Me.tlpTop)
        Me.topPanel.Controls.Add(Me.labelElements)
        Me.topPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.topPanel.Location = New System.Drawing.Point(0, 0)
        Me.topPanel.Name = "topPanel"
        Me.topPanel.Size = New System.Drawing.Size(760, 29)
        Me.topPanel.TabIndex = 37
        '
        'tlpTop
        '
        Me.tlpTop.AutoSize = True
        Me.tlpTop.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpTop.ColumnCount = 3
        Me.tlpTop.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpTop.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpTop.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpTop.Controls.Add(Me.labelNumberOfRows, 1, 0)
        Me.tlpTop.Controls.Add(Me.labeNumberOfRowsValue, 2, 0)
        Me.tlpTop.Controls.Add(Me.checkBoxDynamicSectionBox, 0, 0)
        Me.tlpTop.Location = New System.Drawing.Point(149, 3)
        Me.tlpTop.Name = "tlpTop"
        Me.tlpTop.RowCount = 1
        Me.tlpTop.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpTop.Size = New System.Drawing.Size(268, 23)
        Me.tlpTop.TabIndex = 8
        '
        'labelNumberOfRows
        '
        Me.labelNumberOfRows.AutoSize = True
        Me.labelNumberOfRows.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labelNumberOfRows.Location = New System.Drawing.Point(136, 0)
        Me.labelNumberOfRows.Name = "labelNumberOfRows"
        Me.labelNumberOfRows.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.labelNumberOfRows.Size = New System.Drawing.Size(96, 23)
        Me.labelNumberOfRows.TabIndex = 6
        Me.labelNumberOfRows.Text = "Number of Rows"
        Me.labelNumberOfRows.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'labeNumberOfRowsValue
        '
        Me.labeNumberOfRowsValue.AutoSize = True
        Me.labeNumberOfRowsValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labeNumberOfRowsValue.Location = New System.Drawing.Point(238, 0)
        Me.labeNumberOfRowsValue.Name = "labeNumberOfRowsValue"
        Me.labeNumberOfRowsValue.Size = New System.Drawing.Size(27, 23)
        Me.labeNumberOfRowsValue.TabIndex = 6
        Me.labeNumberOfRowsValue.Text = "N/A"
        Me.labeNumberOfRowsValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'checkBoxDynamicSectionBox
        '
        Me.checkBoxDynamicSectionBox.AutoSize = True
        Me.checkBoxDynamicSectionBox.Location = New System.Drawing.Point(3, 3)
        Me.checkBoxDynamicSectionBox.Name = "checkBoxDynamicSectionBox"
        Me.checkBoxDynamicSectionBox.Size = New System.Drawing.Size(127, 17)
        Me.checkBoxDynamicSectionBox.TabIndex = 5
        Me.checkBoxDynamicSectionBox.Text = "Dynamic Section Box"
        Me.checkBoxDynamicSectionBox.UseVisualStyleBackColor = True
        '
        'labelElements
        '
        Me.labelElements.AutoSize = True
        Me.labelElements.Location = New System.Drawing.Point(16, 9)
        Me.labelElements.Name = "labelElements"
        Me.labelElements.Size = New System.Drawing.Size(50, 13)
        Me.labelElements.TabIndex = 1
        Me.labelElements.Text = "Elements"
        '
        'FormAnalyseQuantity
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(760, 453)
        Me.Controls.Add(Me.topPanel)
        Me.Controls.Add(Me.TableLayoutPanel3)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Location = New System.Drawing.Point(75, 75)
        Me.MinimumSize = New System.Drawing.Size(224, 125)
        Me.Name = "FormAnalyseQuantity"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Analyse Quantities"
        CType(Me.dgData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmFilter.ResumeLayout(False)
        Me.cmTest.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel4.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.topPanel.ResumeLayout(False)
        Me.topPanel.PerformLayout()
        Me.tlpTop.ResumeLayout(False)
        Me.tlpTop.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tvFilterData As System.Windows.Forms.TreeView
    Friend WithEvents cmFilter As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents miFilterBySelectedData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miDistinctFilter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents buttonAdjustView As System.Windows.Forms.Button
    Friend WithEvents buttonSelectCategory As System.Windows.Forms.Button
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents cmTest As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents miArrayFields As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ArrayTableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents miArrayTableFiltered As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents miArrayFromForm As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents buttonUpdateLegend As System.Windows.Forms.Button
	Friend WithEvents buttonExport2Excel As System.Windows.Forms.Button
	Public WithEvents dgData As System.Windows.Forms.DataGridView
	Friend WithEvents miRemoveFilter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents buttonConfigureGrouping As System.Windows.Forms.Button
    Friend WithEvents buttonOK As System.Windows.Forms.Button
    Friend WithEvents miSelectElements As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miShowSelectedElements As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miIsolateSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miUnhideElements As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miSelectColumn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
	Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel4 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents topPanel As System.Windows.Forms.Panel
    Friend WithEvents labelElements As System.Windows.Forms.Label
    Friend WithEvents miRefreshView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents buttonDrawTable As System.Windows.Forms.Button
    Friend WithEvents tlpTop As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents labelNumberOfRows As System.Windows.Forms.Label
    Friend WithEvents labeNumberOfRowsValue As System.Windows.Forms.Label
    Friend WithEvents checkBoxDynamicSectionBox As System.Windows.Forms.CheckBox
End Class
