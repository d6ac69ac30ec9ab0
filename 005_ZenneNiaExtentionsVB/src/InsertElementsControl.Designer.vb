<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InsertElementsControl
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
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.tvComponents = New System.Windows.Forms.TreeView()
        Me.labelInsertedElements = New System.Windows.Forms.Label()
        Me.labelElementsInserted = New System.Windows.Forms.Label()
        Me.ofLoad = New System.Windows.Forms.OpenFileDialog()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.pbPicture = New System.Windows.Forms.PictureBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.buttonRemovePlus = New System.Windows.Forms.Button()
        Me.buttonAddPlus1 = New System.Windows.Forms.Button()
        Me.buttonConfigureRules = New System.Windows.Forms.Button()
        Me.buttonLoadPlus = New System.Windows.Forms.Button()
        Me.buttonInsert2Model = New System.Windows.Forms.Button()
        Me.dataGridViewSelectedComponents = New System.Windows.Forms.DataGridView()
        Me.splitContainerMain = New System.Windows.Forms.SplitContainer()
        Me.splitContainerSelectedRules = New System.Windows.Forms.SplitContainer()
        Me.splitContainerParameters = New System.Windows.Forms.SplitContainer()
        Me.dataGridViewRules = New System.Windows.Forms.DataGridView()
        Me.userControlRuleParametersData = New ZenneNia.Extentions.VB.UserControlRuleParameters()
        CType(Me.pbPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.dataGridViewSelectedComponents, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.splitContainerMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainerMain.Panel1.SuspendLayout()
        Me.splitContainerMain.Panel2.SuspendLayout()
        Me.splitContainerMain.SuspendLayout()
        CType(Me.splitContainerSelectedRules, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainerSelectedRules.Panel1.SuspendLayout()
        Me.splitContainerSelectedRules.Panel2.SuspendLayout()
        Me.splitContainerSelectedRules.SuspendLayout()
        CType(Me.splitContainerParameters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainerParameters.Panel1.SuspendLayout()
        Me.splitContainerParameters.Panel2.SuspendLayout()
        Me.splitContainerParameters.SuspendLayout()
        CType(Me.dataGridViewRules, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tvComponents
        '
        Me.tvComponents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvComponents.HideSelection = False
        Me.tvComponents.Location = New System.Drawing.Point(0, 0)
        Me.tvComponents.Name = "tvComponents"
        Me.tvComponents.Size = New System.Drawing.Size(380, 381)
        Me.tvComponents.TabIndex = 44
        '
        'labelInsertedElements
        '
        Me.labelInsertedElements.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labelInsertedElements.Location = New System.Drawing.Point(192, 357)
        Me.labelInsertedElements.Name = "labelInsertedElements"
        Me.labelInsertedElements.Size = New System.Drawing.Size(33, 13)
        Me.labelInsertedElements.TabIndex = 47
        Me.labelInsertedElements.Text = "0"
        Me.labelInsertedElements.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'labelElementsInserted
        '
        Me.labelElementsInserted.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labelElementsInserted.AutoSize = True
        Me.labelElementsInserted.Location = New System.Drawing.Point(229, 357)
        Me.labelElementsInserted.Name = "labelElementsInserted"
        Me.labelElementsInserted.Size = New System.Drawing.Size(90, 13)
        Me.labelElementsInserted.TabIndex = 46
        Me.labelElementsInserted.Text = "Elements inserted"
        '
        'ofLoad
        '
        Me.ofLoad.DefaultExt = "rfa"
        Me.ofLoad.Multiselect = True
        '
        'BackgroundWorker1
        '
        '
        'pbPicture
        '
        Me.pbPicture.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.pbPicture.ErrorImage = Nothing
        Me.pbPicture.Location = New System.Drawing.Point(0, 73)
        Me.pbPicture.Name = "pbPicture"
        Me.pbPicture.Size = New System.Drawing.Size(88, 88)
        Me.pbPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbPicture.TabIndex = 48
        Me.pbPicture.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.buttonRemovePlus)
        Me.Panel1.Controls.Add(Me.pbPicture)
        Me.Panel1.Controls.Add(Me.buttonAddPlus1)
        Me.Panel1.Controls.Add(Me.buttonConfigureRules)
        Me.Panel1.Controls.Add(Me.buttonLoadPlus)
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(90, 279)
        Me.Panel1.TabIndex = 49
        '
        'buttonRemovePlus
        '
        Me.buttonRemovePlus.Enabled = False
        Me.buttonRemovePlus.Location = New System.Drawing.Point(0, 38)
        Me.buttonRemovePlus.Name = "buttonRemovePlus"
        Me.buttonRemovePlus.Size = New System.Drawing.Size(87, 29)
        Me.buttonRemovePlus.TabIndex = 42
        Me.buttonRemovePlus.Text = "<-- &Remove"
        Me.buttonRemovePlus.UseVisualStyleBackColor = True
        '
        'buttonAddPlus1
        '
        Me.buttonAddPlus1.Location = New System.Drawing.Point(0, 3)
        Me.buttonAddPlus1.Name = "buttonAddPlus1"
        Me.buttonAddPlus1.Size = New System.Drawing.Size(87, 29)
        Me.buttonAddPlus1.TabIndex = 43
        Me.buttonAddPlus1.Text = "&Add -->"
        Me.buttonAddPlus1.UseVisualStyleBackColor = True
        '
        'buttonConfigureRules
        '
        Me.buttonConfigureRules.Location = New System.Drawing.Point(0, 204)
        Me.buttonConfigureRules.Name = "buttonConfigureRules"
        Me.buttonConfigureRules.Size = New System.Drawing.Size(87, 29)
        Me.buttonConfigureRules.TabIndex = 41
        Me.buttonConfigureRules.Text = "btConfigureRules"
        Me.buttonConfigureRules.UseVisualStyleBackColor = True
        '
        'buttonLoadPlus
        '
        Me.buttonLoadPlus.Location = New System.Drawing.Point(0, 169)
        Me.buttonLoadPlus.Name = "buttonLoadPlus"
        Me.buttonLoadPlus.Size = New System.Drawing.Size(87, 29)
        Me.buttonLoadPlus.TabIndex = 41
        Me.buttonLoadPlus.Text = "&Load ..."
        Me.buttonLoadPlus.UseVisualStyleBackColor = True
        '
        'buttonInsert2Model
        '
        Me.buttonInsert2Model.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonInsert2Model.Location = New System.Drawing.Point(378, 349)
        Me.buttonInsert2Model.Name = "buttonInsert2Model"
        Me.buttonInsert2Model.Size = New System.Drawing.Size(154, 29)
        Me.buttonInsert2Model.TabIndex = 45
        Me.buttonInsert2Model.Text = "Add2Model"
        Me.buttonInsert2Model.UseVisualStyleBackColor = True
        '
        'dataGridViewSelectedComponents
        '
        Me.dataGridViewSelectedComponents.AllowUserToAddRows = False
        Me.dataGridViewSelectedComponents.AllowUserToDeleteRows = False
        Me.dataGridViewSelectedComponents.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dataGridViewSelectedComponents.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle11
        Me.dataGridViewSelectedComponents.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dataGridViewSelectedComponents.DefaultCellStyle = DataGridViewCellStyle12
        Me.dataGridViewSelectedComponents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dataGridViewSelectedComponents.Location = New System.Drawing.Point(0, 0)
        Me.dataGridViewSelectedComponents.MultiSelect = False
        Me.dataGridViewSelectedComponents.Name = "dataGridViewSelectedComponents"
        Me.dataGridViewSelectedComponents.ReadOnly = True
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle13.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle13.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle13.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dataGridViewSelectedComponents.RowHeadersDefaultCellStyle = DataGridViewCellStyle13
        Me.dataGridViewSelectedComponents.RowHeadersVisible = False
        Me.dataGridViewSelectedComponents.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dataGridViewSelectedComponents.Size = New System.Drawing.Size(433, 70)
        Me.dataGridViewSelectedComponents.TabIndex = 40
        '
        'splitContainerMain
        '
        Me.splitContainerMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.splitContainerMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitContainerMain.Location = New System.Drawing.Point(3, 3)
        Me.splitContainerMain.Name = "splitContainerMain"
        '
        'splitContainerMain.Panel1
        '
        Me.splitContainerMain.Panel1.Controls.Add(Me.tvComponents)
        '
        'splitContainerMain.Panel2
        '
        Me.splitContainerMain.Panel2.Controls.Add(Me.splitContainerSelectedRules)
        Me.splitContainerMain.Panel2.Controls.Add(Me.Panel1)
        Me.splitContainerMain.Panel2.Controls.Add(Me.labelInsertedElements)
        Me.splitContainerMain.Panel2.Controls.Add(Me.labelElementsInserted)
        Me.splitContainerMain.Panel2.Controls.Add(Me.buttonInsert2Model)
        Me.splitContainerMain.Size = New System.Drawing.Size(919, 381)
        Me.splitContainerMain.SplitterDistance = 380
        Me.splitContainerMain.TabIndex = 50
        '
        'splitContainerSelectedRules
        '
        Me.splitContainerSelectedRules.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.splitContainerSelectedRules.Location = New System.Drawing.Point(99, 3)
        Me.splitContainerSelectedRules.Name = "splitContainerSelectedRules"
        Me.splitContainerSelectedRules.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitContainerSelectedRules.Panel1
        '
        Me.splitContainerSelectedRules.Panel1.Controls.Add(Me.dataGridViewSelectedComponents)
        '
        'splitContainerSelectedRules.Panel2
        '
        Me.splitContainerSelectedRules.Panel2.Controls.Add(Me.splitContainerParameters)
        Me.splitContainerSelectedRules.Size = New System.Drawing.Size(433, 340)
        Me.splitContainerSelectedRules.SplitterDistance = 70
        Me.splitContainerSelectedRules.TabIndex = 51
        '
        'splitContainerParameters
        '
        Me.splitContainerParameters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainerParameters.Location = New System.Drawing.Point(0, 0)
        Me.splitContainerParameters.Name = "splitContainerParameters"
        '
        'splitContainerParameters.Panel1
        '
        Me.splitContainerParameters.Panel1.Controls.Add(Me.dataGridViewRules)
        '
        'splitContainerParameters.Panel2
        '
        Me.splitContainerParameters.Panel2.Controls.Add(Me.userControlRuleParametersData)
        Me.splitContainerParameters.Size = New System.Drawing.Size(433, 266)
        Me.splitContainerParameters.SplitterDistance = 277
        Me.splitContainerParameters.TabIndex = 0
        '
        'dataGridViewRules
        '
        Me.dataGridViewRules.AllowUserToAddRows = False
        Me.dataGridViewRules.AllowUserToDeleteRows = False
        Me.dataGridViewRules.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle14.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle14.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle14.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle14.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle14.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dataGridViewRules.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle14
        Me.dataGridViewRules.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle15.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle15.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle15.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dataGridViewRules.DefaultCellStyle = DataGridViewCellStyle15
        Me.dataGridViewRules.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dataGridViewRules.Location = New System.Drawing.Point(0, 0)
        Me.dataGridViewRules.MultiSelect = False
        Me.dataGridViewRules.Name = "dataGridViewRules"
        Me.dataGridViewRules.ReadOnly = True
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle16.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle16.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle16.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle16.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle16.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle16.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dataGridViewRules.RowHeadersDefaultCellStyle = DataGridViewCellStyle16
        Me.dataGridViewRules.RowHeadersVisible = False
        Me.dataGridViewRules.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dataGridViewRules.Size = New System.Drawing.Size(277, 266)
        Me.dataGridViewRules.TabIndex = 41
        '
        'userControlRuleParametersData
        '
        Me.userControlRuleParametersData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.userControlRuleParametersData.Location = New System.Drawing.Point(0, 0)
        Me.userControlRuleParametersData.Name = "userControlRuleParametersData"
        Me.userControlRuleParametersData.Size = New System.Drawing.Size(152, 266)
        Me.userControlRuleParametersData.TabIndex = 0
        '
        'InsertElementsControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.splitContainerMain)
        Me.Name = "InsertElementsControl"
        Me.Size = New System.Drawing.Size(922, 387)
        CType(Me.pbPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        CType(Me.dataGridViewSelectedComponents, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainerMain.Panel1.ResumeLayout(False)
        Me.splitContainerMain.Panel2.ResumeLayout(False)
        Me.splitContainerMain.Panel2.PerformLayout()
        CType(Me.splitContainerMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainerMain.ResumeLayout(False)
        Me.splitContainerSelectedRules.Panel1.ResumeLayout(False)
        Me.splitContainerSelectedRules.Panel2.ResumeLayout(False)
        CType(Me.splitContainerSelectedRules, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainerSelectedRules.ResumeLayout(False)
        Me.splitContainerParameters.Panel1.ResumeLayout(False)
        Me.splitContainerParameters.Panel2.ResumeLayout(False)
        CType(Me.splitContainerParameters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainerParameters.ResumeLayout(False)
        CType(Me.dataGridViewRules, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tvComponents As System.Windows.Forms.TreeView
    Friend WithEvents buttonLoadPlus As System.Windows.Forms.Button
    Friend WithEvents buttonRemovePlus As System.Windows.Forms.Button
    Friend WithEvents dataGridViewSelectedComponents As System.Windows.Forms.DataGridView
    Friend WithEvents buttonInsert2Model As System.Windows.Forms.Button
    Friend WithEvents labelInsertedElements As System.Windows.Forms.Label
    Friend WithEvents labelElementsInserted As System.Windows.Forms.Label
    Friend WithEvents ofLoad As System.Windows.Forms.OpenFileDialog
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents pbPicture As System.Windows.Forms.PictureBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents buttonConfigureRules As System.Windows.Forms.Button
    Friend WithEvents buttonAddPlus1 As System.Windows.Forms.Button
    Friend WithEvents splitContainerMain As System.Windows.Forms.SplitContainer
    Friend WithEvents dataGridViewRules As System.Windows.Forms.DataGridView
    Friend WithEvents splitContainerSelectedRules As System.Windows.Forms.SplitContainer
    Friend WithEvents splitContainerParameters As System.Windows.Forms.SplitContainer
    Friend WithEvents userControlRuleParametersData As ZenneNia.Extentions.VB.UserControlRuleParameters
End Class
