Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigureRulesControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.dgData = New System.Windows.Forms.DataGridView()
        Me.cmData = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuItemCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuItemDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.tvFilterData = New System.Windows.Forms.TreeView()
        Me.buttonConfigureGrouping = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        CType(Me.dgData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmData.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgData
        '
        Me.dgData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgData.ContextMenuStrip = Me.cmData
        Me.dgData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgData.Location = New System.Drawing.Point(0, 3)
        Me.dgData.Name = "dgData"
        Me.dgData.Size = New System.Drawing.Size(340, 295)
        Me.dgData.TabIndex = 0
        '
        'cmData
        '
        Me.cmData.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuItemCopy, Me.menuItemDelete})
        Me.cmData.Name = "cmData"
        Me.cmData.Size = New System.Drawing.Size(154, 70)
        '
        'menuItemCopy
        '
        Me.menuItemCopy.Name = "menuItemCopy"
        Me.menuItemCopy.Size = New System.Drawing.Size(153, 22)
        Me.menuItemCopy.Text = "menuItemCopy"
        '
        'menuItemDelete
        '
        Me.menuItemDelete.Name = "menuItemDelete"
        Me.menuItemDelete.Size = New System.Drawing.Size(153, 22)
        Me.menuItemDelete.Text = "menuItemDelete"
        '
        'tvFilterData
        '
        Me.tvFilterData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvFilterData.Location = New System.Drawing.Point(3, 3)
        Me.tvFilterData.Name = "tvFilterData"
        Me.tvFilterData.Size = New System.Drawing.Size(194, 263)
        Me.tvFilterData.TabIndex = 1
        '
        'buttonConfigureGrouping
        '
        Me.buttonConfigureGrouping.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.buttonConfigureGrouping.AutoSize = True
        Me.buttonConfigureGrouping.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonConfigureGrouping.Location = New System.Drawing.Point(3, 272)
        Me.buttonConfigureGrouping.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonConfigureGrouping.Name = "buttonConfigureGrouping"
        Me.buttonConfigureGrouping.Size = New System.Drawing.Size(108, 23)
        Me.buttonConfigureGrouping.TabIndex = 2
        Me.buttonConfigureGrouping.Text = "Configure Grouping"
        Me.buttonConfigureGrouping.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.buttonConfigureGrouping, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tvFilterData, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(200, 298)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TableLayoutPanel1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.dgData)
        Me.SplitContainer1.Panel2.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.SplitContainer1.Size = New System.Drawing.Size(544, 298)
        Me.SplitContainer1.SplitterDistance = 200
        Me.SplitContainer1.TabIndex = 4
        '
        'ConfigureRulesControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "ConfigureRulesControl"
        Me.Size = New System.Drawing.Size(547, 304)
        CType(Me.dgData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmData.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgData As System.Windows.Forms.DataGridView
    Friend WithEvents tvFilterData As System.Windows.Forms.TreeView
    Friend WithEvents cmData As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents menuItemCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents buttonConfigureGrouping As System.Windows.Forms.Button
    Friend WithEvents menuItemDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer

End Class
