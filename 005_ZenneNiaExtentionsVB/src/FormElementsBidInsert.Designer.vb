<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormElementsBidInsert
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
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
        Me.cmFilter = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuItemSelectColumn = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuItemFilterBySelectedData = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuItemDistinctValues = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuItemRemoveAllFilters = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuItemRefreshView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.menuItemShowElementById = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuItemIsolateSelectedElementsInActiveView = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuItemUnhideHiddenElements = New System.Windows.Forms.ToolStripMenuItem()
        Me.miShowRoomsDataByCeilingHeight = New System.Windows.Forms.ToolStripMenuItem()
        Me.tvFilterData = New System.Windows.Forms.TreeView()
        Me.dgElements = New System.Windows.Forms.DataGridView()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.buttonExport2Excel = New System.Windows.Forms.Button()
        Me.buttonDrawTable = New System.Windows.Forms.Button()
        Me.buttonSelectCategory = New System.Windows.Forms.Button()
        Me.buttonSelectParameters = New System.Windows.Forms.Button()
        Me.TabControlMain = New System.Windows.Forms.TabControl()
        Me.TabPageRelatedElements = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.buttonConfigureGrouping = New System.Windows.Forms.Button()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.topPanel = New System.Windows.Forms.Panel()
        Me.tlpTop = New System.Windows.Forms.TableLayoutPanel()
        Me.labelNumberOfRows = New System.Windows.Forms.Label()
        Me.labeNumberOfRowsValue = New System.Windows.Forms.Label()
        Me.checkBoxDynamicSectionBox = New System.Windows.Forms.CheckBox()
        Me.labelElements = New System.Windows.Forms.Label()
        Me.TabPageInsertElements = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel5 = New System.Windows.Forms.TableLayoutPanel()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.buttonAdjustView = New System.Windows.Forms.Button()
        Me.ControlInsertElements = New ZenneNia.Extentions.VB.InsertElementsControl()
        Me.cmFilter.SuspendLayout()
        CType(Me.dgElements, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControlMain.SuspendLayout()
        Me.TabPageRelatedElements.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.topPanel.SuspendLayout()
        Me.tlpTop.SuspendLayout()
        Me.TabPageInsertElements.SuspendLayout()
        Me.TableLayoutPanel5.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmFilter
        '
        Me.cmFilter.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuItemSelectColumn, Me.menuItemFilterBySelectedData, Me.menuItemDistinctValues, Me.menuItemRemoveAllFilters, Me.menuItemRefreshView, Me.ToolStripSeparator1, Me.menuItemShowElementById, Me.menuItemIsolateSelectedElementsInActiveView, Me.menuItemUnhideHiddenElements})
        Me.cmFilter.Name = "cmFilter"
        Me.cmFilter.Size = New System.Drawing.Size(284, 186)
        '
        'menuItemSelectColumn
        '
        Me.menuItemSelectColumn.Name = "menuItemSelectColumn"
        Me.menuItemSelectColumn.Size = New System.Drawing.Size(283, 22)
        Me.menuItemSelectColumn.Text = "Select Column"
        '
        'menuItemFilterBySelectedData
        '
        Me.menuItemFilterBySelectedData.Name = "menuItemFilterBySelectedData"
        Me.menuItemFilterBySelectedData.Size = New System.Drawing.Size(283, 22)
        Me.menuItemFilterBySelectedData.Text = "Filter By Selected Data"
        '
        'menuItemDistinctValues
        '
        Me.menuItemDistinctValues.Name = "menuItemDistinctValues"
        Me.menuItemDistinctValues.Size = New System.Drawing.Size(283, 22)
        Me.menuItemDistinctValues.Text = "Distinct Values in Column"
        '
        'menuItemRemoveAllFilters
        '
        Me.menuItemRemoveAllFilters.Name = "menuItemRemoveAllFilters"
        Me.menuItemRemoveAllFilters.Size = New System.Drawing.Size(283, 22)
        Me.menuItemRemoveAllFilters.Text = "Remove Filter"
        '
        'menuItemRefreshView
        '
        Me.menuItemRefreshView.Name = "menuItemRefreshView"
        Me.menuItemRefreshView.Size = New System.Drawing.Size(283, 22)
        Me.menuItemRefreshView.Text = "Refresh View"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(280, 6)
        '
        'menuItemShowElementById
        '
        Me.menuItemShowElementById.Name = "menuItemShowElementById"
        Me.menuItemShowElementById.Size = New System.Drawing.Size(283, 22)
        Me.menuItemShowElementById.Text = "Show by Element ID"
        Me.menuItemShowElementById.Visible = False
        '
        'menuItemIsolateSelectedElementsInActiveView
        '
        Me.menuItemIsolateSelectedElementsInActiveView.Name = "menuItemIsolateSelectedElementsInActiveView"
        Me.menuItemIsolateSelectedElementsInActiveView.Size = New System.Drawing.Size(283, 22)
        Me.menuItemIsolateSelectedElementsInActiveView.Text = "Isolate Selected Elements in Active View"
        '
        'menuItemUnhideHiddenElements
        '
        Me.menuItemUnhideHiddenElements.Name = "menuItemUnhideHiddenElements"
        Me.menuItemUnhideHiddenElements.Size = New System.Drawing.Size(283, 22)
        Me.menuItemUnhideHiddenElements.Text = "Unhide Hidden Elements"
        '
        'miShowRoomsDataByCeilingHeight
        '
        Me.miShowRoomsDataByCeilingHeight.Name = "miShowRoomsDataByCeilingHeight"
        Me.miShowRoomsDataByCeilingHeight.Size = New System.Drawing.Size(168, 22)
        Me.miShowRoomsDataByCeilingHeight.Text = "By ceiling height"
        '
        'tvFilterData
        '
        Me.tvFilterData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvFilterData.FullRowSelect = True
        Me.tvFilterData.HideSelection = False
        Me.tvFilterData.Location = New System.Drawing.Point(3, 3)
        Me.tvFilterData.Name = "tvFilterData"
        Me.tvFilterData.Size = New System.Drawing.Size(167, 372)
        Me.tvFilterData.TabIndex = 4
        '
        'dgElements
        '
        Me.dgElements.AllowUserToAddRows = False
        Me.dgElements.AllowUserToDeleteRows = False
        Me.dgElements.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgElements.ContextMenuStrip = Me.cmFilter
        Me.dgElements.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgElements.Location = New System.Drawing.Point(3, 3)
        Me.dgElements.Name = "dgElements"
        Me.dgElements.ReadOnly = True
        Me.dgElements.Size = New System.Drawing.Size(918, 372)
        Me.dgElements.TabIndex = 0
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.buttonExport2Excel, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.buttonDrawTable, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.buttonSelectCategory, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.buttonSelectParameters, 2, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 381)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(409, 29)
        Me.TableLayoutPanel1.TabIndex = 33
        '
        'buttonExport2Excel
        '
        Me.buttonExport2Excel.AutoSize = True
        Me.buttonExport2Excel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonExport2Excel.Location = New System.Drawing.Point(3, 3)
        Me.buttonExport2Excel.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonExport2Excel.Name = "buttonExport2Excel"
        Me.buttonExport2Excel.Size = New System.Drawing.Size(79, 23)
        Me.buttonExport2Excel.TabIndex = 0
        Me.buttonExport2Excel.Text = "Export2Excel"
        Me.buttonExport2Excel.UseVisualStyleBackColor = True
        '
        'buttonDrawTable
        '
        Me.buttonDrawTable.AutoSize = True
        Me.buttonDrawTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonDrawTable.Location = New System.Drawing.Point(88, 3)
        Me.buttonDrawTable.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonDrawTable.Name = "buttonDrawTable"
        Me.buttonDrawTable.Size = New System.Drawing.Size(78, 23)
        Me.buttonDrawTable.TabIndex = 0
        Me.buttonDrawTable.Text = "btDrawTable"
        Me.buttonDrawTable.UseVisualStyleBackColor = True
        '
        'buttonSelectCategory
        '
        Me.buttonSelectCategory.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonSelectCategory.AutoSize = True
        Me.buttonSelectCategory.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonSelectCategory.Location = New System.Drawing.Point(287, 3)
        Me.buttonSelectCategory.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonSelectCategory.Name = "buttonSelectCategory"
        Me.buttonSelectCategory.Size = New System.Drawing.Size(119, 23)
        Me.buttonSelectCategory.TabIndex = 2
        Me.buttonSelectCategory.Text = "buttonSelectCategory"
        Me.buttonSelectCategory.UseVisualStyleBackColor = True
        '
        'buttonSelectParameters
        '
        Me.buttonSelectParameters.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonSelectParameters.AutoSize = True
        Me.buttonSelectParameters.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonSelectParameters.Location = New System.Drawing.Point(172, 3)
        Me.buttonSelectParameters.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonSelectParameters.Name = "buttonSelectParameters"
        Me.buttonSelectParameters.Size = New System.Drawing.Size(109, 23)
        Me.buttonSelectParameters.TabIndex = 2
        Me.buttonSelectParameters.Text = "btSelectParameters"
        Me.buttonSelectParameters.UseVisualStyleBackColor = True
        '
        'TabControlMain
        '
        Me.TabControlMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControlMain.Controls.Add(Me.TabPageRelatedElements)
        Me.TabControlMain.Controls.Add(Me.TabPageInsertElements)
        Me.TabControlMain.Location = New System.Drawing.Point(12, 12)
        Me.TabControlMain.Name = "TabControlMain"
        Me.TabControlMain.SelectedIndex = 0
        Me.TabControlMain.Size = New System.Drawing.Size(1118, 480)
        Me.TabControlMain.TabIndex = 5
        '
        'TabPageRelatedElements
        '
        Me.TabPageRelatedElements.Controls.Add(Me.SplitContainer1)
        Me.TabPageRelatedElements.Controls.Add(Me.topPanel)
        Me.TabPageRelatedElements.Location = New System.Drawing.Point(4, 22)
        Me.TabPageRelatedElements.Name = "TabPageRelatedElements"
        Me.TabPageRelatedElements.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageRelatedElements.Size = New System.Drawing.Size(1110, 454)
        Me.TabPageRelatedElements.TabIndex = 0
        Me.TabPageRelatedElements.Text = "TabPageRelatedElements"
        Me.TabPageRelatedElements.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 38)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TableLayoutPanel2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TableLayoutPanel3)
        Me.SplitContainer1.Size = New System.Drawing.Size(1101, 413)
        Me.SplitContainer1.SplitterDistance = 173
        Me.SplitContainer1.TabIndex = 38
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.Controls.Add(Me.TableLayoutPanel4, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.tvFilterData, 0, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(173, 413)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.AutoSize = True
        Me.TableLayoutPanel4.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel4.ColumnCount = 1
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel4.Controls.Add(Me.buttonConfigureGrouping, 0, 0)
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(3, 381)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 1
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(114, 29)
        Me.TableLayoutPanel4.TabIndex = 34
        '
        'buttonConfigureGrouping
        '
        Me.buttonConfigureGrouping.AutoSize = True
        Me.buttonConfigureGrouping.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonConfigureGrouping.Location = New System.Drawing.Point(3, 3)
        Me.buttonConfigureGrouping.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonConfigureGrouping.Name = "buttonConfigureGrouping"
        Me.buttonConfigureGrouping.Size = New System.Drawing.Size(108, 23)
        Me.buttonConfigureGrouping.TabIndex = 32
        Me.buttonConfigureGrouping.Text = "Configure Grouping"
        Me.buttonConfigureGrouping.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 1
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.TableLayoutPanel1, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.dgElements, 0, 0)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(924, 413)
        Me.TableLayoutPanel3.TabIndex = 0
        '
        'topPanel
        '
        Me.topPanel.Controls.Add(Me.tlpTop)
        Me.topPanel.Controls.Add(Me.labelElements)
        Me.topPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.topPanel.Location = New System.Drawing.Point(3, 3)
        Me.topPanel.Name = "topPanel"
        Me.topPanel.Size = New System.Drawing.Size(1104, 29)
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
        Me.tlpTop.Location = New System.Drawing.Point(140, 3)
        Me.tlpTop.Name = "tlpTop"
        Me.tlpTop.RowCount = 1
        Me.tlpTop.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpTop.Size = New System.Drawing.Size(268, 23)
        Me.tlpTop.TabIndex = 7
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
        Me.labelElements.Location = New System.Drawing.Point(5, 9)
        Me.labelElements.Name = "labelElements"
        Me.labelElements.Size = New System.Drawing.Size(50, 13)
        Me.labelElements.TabIndex = 1
        Me.labelElements.Text = "Elements"
        '
        'TabPageInsertElements
        '
        Me.TabPageInsertElements.Controls.Add(Me.ControlInsertElements)
        Me.TabPageInsertElements.Location = New System.Drawing.Point(4, 22)
        Me.TabPageInsertElements.Name = "TabPageInsertElements"
        Me.TabPageInsertElements.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageInsertElements.Size = New System.Drawing.Size(1110, 454)
        Me.TabPageInsertElements.TabIndex = 2
        Me.TabPageInsertElements.Text = "TabPageInsertElements"
        Me.TabPageInsertElements.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel5
        '
        Me.TableLayoutPanel5.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel5.AutoSize = True
        Me.TableLayoutPanel5.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel5.ColumnCount = 3
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel5.Controls.Add(Me.buttonCancel, 2, 0)
        Me.TableLayoutPanel5.Controls.Add(Me.buttonOK, 1, 0)
        Me.TableLayoutPanel5.Controls.Add(Me.buttonAdjustView, 0, 0)
        Me.TableLayoutPanel5.Location = New System.Drawing.Point(872, 498)
        Me.TableLayoutPanel5.Name = "TableLayoutPanel5"
        Me.TableLayoutPanel5.RowCount = 1
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel5.Size = New System.Drawing.Size(258, 29)
        Me.TableLayoutPanel5.TabIndex = 34
        '
        'buttonCancel
        '
        Me.buttonCancel.AutoSize = True
        Me.buttonCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonCancel.Location = New System.Drawing.Point(175, 3)
        Me.buttonCancel.MinimumSize = New System.Drawing.Size(80, 0)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(80, 23)
        Me.buttonCancel.TabIndex = 0
        Me.buttonCancel.Text = "Cancel"
        Me.buttonCancel.UseVisualStyleBackColor = True
        '
        'buttonOK
        '
        Me.buttonOK.AutoSize = True
        Me.buttonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonOK.Location = New System.Drawing.Point(89, 3)
        Me.buttonOK.MinimumSize = New System.Drawing.Size(80, 0)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(80, 23)
        Me.buttonOK.TabIndex = 0
        Me.buttonOK.Text = "OK"
        Me.buttonOK.UseVisualStyleBackColor = True
        '
        'buttonAdjustView
        '
        Me.buttonAdjustView.AutoSize = True
        Me.buttonAdjustView.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonAdjustView.Location = New System.Drawing.Point(3, 3)
        Me.buttonAdjustView.MinimumSize = New System.Drawing.Size(80, 0)
        Me.buttonAdjustView.Name = "buttonAdjustView"
        Me.buttonAdjustView.Size = New System.Drawing.Size(80, 23)
        Me.buttonAdjustView.TabIndex = 0
        Me.buttonAdjustView.Text = "Adjust View"
        Me.buttonAdjustView.UseVisualStyleBackColor = True
        Me.buttonAdjustView.Visible = False
        '
        'ControlInsertElements
        '
        Me.ControlInsertElements.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ControlInsertElements.Location = New System.Drawing.Point(3, 3)
        Me.ControlInsertElements.Name = "ControlInsertElements"
        Me.ControlInsertElements.Size = New System.Drawing.Size(1104, 448)
        Me.ControlInsertElements.TabIndex = 0
        '
        'FormElementsBidInsert
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1142, 533)
        Me.Controls.Add(Me.TableLayoutPanel5)
        Me.Controls.Add(Me.TabControlMain)
        Me.Location = New System.Drawing.Point(75, 75)
        Me.MinimumSize = New System.Drawing.Size(291, 213)
        Me.Name = "FormElementsBidInsert"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Rooms"
        Me.cmFilter.ResumeLayout(False)
        CType(Me.dgElements, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.TabControlMain.ResumeLayout(False)
        Me.TabPageRelatedElements.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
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
        Me.TabPageInsertElements.ResumeLayout(False)
        Me.TableLayoutPanel5.ResumeLayout(False)
        Me.TableLayoutPanel5.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dgElements As System.Windows.Forms.DataGridView
    Friend WithEvents cmFilter As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents menuItemRemoveAllFilters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents miShowRoomsDataByCeilingHeight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuItemFilterBySelectedData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuItemDistinctValues As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tvFilterData As System.Windows.Forms.TreeView
    Friend WithEvents menuItemSelectColumn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuItemShowElementById As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuItemIsolateSelectedElementsInActiveView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuItemUnhideHiddenElements As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents buttonConfigureGrouping As System.Windows.Forms.Button
    Friend WithEvents buttonSelectParameters As System.Windows.Forms.Button
    Friend WithEvents TabControlMain As System.Windows.Forms.TabControl
    Friend WithEvents TabPageRelatedElements As System.Windows.Forms.TabPage
    Friend WithEvents TabPageInsertElements As System.Windows.Forms.TabPage
    Friend WithEvents ControlInsertElements As ZenneNia.Extentions.VB.InsertElementsControl
    Friend WithEvents buttonSelectCategory As System.Windows.Forms.Button
    Friend WithEvents topPanel As System.Windows.Forms.Panel
    Friend WithEvents labelElements As System.Windows.Forms.Label
    Friend WithEvents menuItemRefreshView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents buttonExport2Excel As System.Windows.Forms.Button
    Friend WithEvents buttonDrawTable As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel4 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpTop As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents labelNumberOfRows As System.Windows.Forms.Label
    Friend WithEvents labeNumberOfRowsValue As System.Windows.Forms.Label
    Friend WithEvents checkBoxDynamicSectionBox As System.Windows.Forms.CheckBox
    Private WithEvents TableLayoutPanel5 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents buttonCancel As System.Windows.Forms.Button
    Friend WithEvents buttonOK As System.Windows.Forms.Button
    Friend WithEvents buttonAdjustView As System.Windows.Forms.Button
End Class
