<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormElementParameters
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmInstanceParameters = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ForWorkToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ForInfoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotSelectedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.groupBoxMain = New System.Windows.Forms.GroupBox()
        Me.buttonMoveDown = New System.Windows.Forms.Button()
        Me.buttonMoveUp = New System.Windows.Forms.Button()
        Me.buttonAddPlus1 = New System.Windows.Forms.Button()
        Me.buttonRemovePlus = New System.Windows.Forms.Button()
        Me.labelSelectedParameters = New System.Windows.Forms.Label()
        Me.labelAvailableParameters = New System.Windows.Forms.Label()
        Me.dgAvailableParameters = New System.Windows.Forms.DataGridView()
        Me.dgSelectedParameters = New System.Windows.Forms.DataGridView()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.cmInstanceParameters.SuspendLayout()
        Me.groupBoxMain.SuspendLayout()
        CType(Me.dgAvailableParameters, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgSelectedParameters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmInstanceParameters
        '
        Me.cmInstanceParameters.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ForWorkToolStripMenuItem, Me.ForInfoToolStripMenuItem, Me.NotSelectedToolStripMenuItem})
        Me.cmInstanceParameters.Name = "cmInstanceParameters"
        Me.cmInstanceParameters.Size = New System.Drawing.Size(153, 92)
        '
        'ForWorkToolStripMenuItem
        '
        Me.ForWorkToolStripMenuItem.Name = "ForWorkToolStripMenuItem"
        Me.ForWorkToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ForWorkToolStripMenuItem.Text = "ForWork"
        '
        'ForInfoToolStripMenuItem
        '
        Me.ForInfoToolStripMenuItem.Name = "ForInfoToolStripMenuItem"
        Me.ForInfoToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ForInfoToolStripMenuItem.Text = "ForInfo"
        '
        'NotSelectedToolStripMenuItem
        '
        Me.NotSelectedToolStripMenuItem.Name = "NotSelectedToolStripMenuItem"
        Me.NotSelectedToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.NotSelectedToolStripMenuItem.Text = "NotSelected"
        '
        'groupBoxMain
        '
        Me.groupBoxMain.Controls.Add(Me.buttonMoveDown)
        Me.groupBoxMain.Controls.Add(Me.buttonMoveUp)
        Me.groupBoxMain.Controls.Add(Me.buttonAddPlus1)
        Me.groupBoxMain.Controls.Add(Me.buttonRemovePlus)
        Me.groupBoxMain.Controls.Add(Me.labelSelectedParameters)
        Me.groupBoxMain.Controls.Add(Me.labelAvailableParameters)
        Me.groupBoxMain.Controls.Add(Me.dgAvailableParameters)
        Me.groupBoxMain.Controls.Add(Me.dgSelectedParameters)
        Me.groupBoxMain.Location = New System.Drawing.Point(12, 12)
        Me.groupBoxMain.Name = "groupBoxMain"
        Me.groupBoxMain.Size = New System.Drawing.Size(730, 549)
        Me.groupBoxMain.TabIndex = 16
        Me.groupBoxMain.TabStop = False
        '
        'buttonMoveDown
        '
        Me.buttonMoveDown.Enabled = False
        Me.buttonMoveDown.Location = New System.Drawing.Point(640, 508)
        Me.buttonMoveDown.Name = "buttonMoveDown"
        Me.buttonMoveDown.Size = New System.Drawing.Size(75, 29)
        Me.buttonMoveDown.TabIndex = 39
        Me.buttonMoveDown.Text = "Move &Down"
        Me.buttonMoveDown.UseVisualStyleBackColor = True
        '
        'buttonMoveUp
        '
        Me.buttonMoveUp.Enabled = False
        Me.buttonMoveUp.Location = New System.Drawing.Point(559, 508)
        Me.buttonMoveUp.Name = "buttonMoveUp"
        Me.buttonMoveUp.Size = New System.Drawing.Size(75, 29)
        Me.buttonMoveUp.TabIndex = 38
        Me.buttonMoveUp.Text = "Move &Up"
        Me.buttonMoveUp.UseVisualStyleBackColor = True
        '
        'buttonAddPlus1
        '
        Me.buttonAddPlus1.Enabled = False
        Me.buttonAddPlus1.Location = New System.Drawing.Point(310, 285)
        Me.buttonAddPlus1.Name = "buttonAddPlus1"
        Me.buttonAddPlus1.Size = New System.Drawing.Size(75, 29)
        Me.buttonAddPlus1.TabIndex = 32
        Me.buttonAddPlus1.Text = "&Add -->"
        Me.buttonAddPlus1.UseVisualStyleBackColor = True
        '
        'buttonRemovePlus
        '
        Me.buttonRemovePlus.Enabled = False
        Me.buttonRemovePlus.Location = New System.Drawing.Point(310, 320)
        Me.buttonRemovePlus.Name = "buttonRemovePlus"
        Me.buttonRemovePlus.Size = New System.Drawing.Size(75, 29)
        Me.buttonRemovePlus.TabIndex = 31
        Me.buttonRemovePlus.Text = "<-- &Remove"
        Me.buttonRemovePlus.UseVisualStyleBackColor = True
        '
        'labelSelectedParameters
        '
        Me.labelSelectedParameters.AutoSize = True
        Me.labelSelectedParameters.Location = New System.Drawing.Point(409, 16)
        Me.labelSelectedParameters.Name = "labelSelectedParameters"
        Me.labelSelectedParameters.Size = New System.Drawing.Size(105, 13)
        Me.labelSelectedParameters.TabIndex = 30
        Me.labelSelectedParameters.Text = "Selected Parameters"
        '
        'labelAvailableParameters
        '
        Me.labelAvailableParameters.AutoSize = True
        Me.labelAvailableParameters.Location = New System.Drawing.Point(6, 16)
        Me.labelAvailableParameters.Name = "labelAvailableParameters"
        Me.labelAvailableParameters.Size = New System.Drawing.Size(106, 13)
        Me.labelAvailableParameters.TabIndex = 1
        Me.labelAvailableParameters.Text = "Available Parameters"
        '
        'dgAvailableParameters
        '
        Me.dgAvailableParameters.AllowUserToAddRows = False
        Me.dgAvailableParameters.AllowUserToDeleteRows = False
        Me.dgAvailableParameters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgAvailableParameters.Location = New System.Drawing.Point(9, 34)
        Me.dgAvailableParameters.Name = "dgAvailableParameters"
        Me.dgAvailableParameters.ReadOnly = True
        Me.dgAvailableParameters.RowHeadersVisible = False
        Me.dgAvailableParameters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgAvailableParameters.Size = New System.Drawing.Size(270, 503)
        Me.dgAvailableParameters.TabIndex = 0
        '
        'dgSelectedParameters
        '
        Me.dgSelectedParameters.AllowUserToAddRows = False
        Me.dgSelectedParameters.AllowUserToDeleteRows = False
        Me.dgSelectedParameters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgSelectedParameters.Location = New System.Drawing.Point(412, 34)
        Me.dgSelectedParameters.Name = "dgSelectedParameters"
        Me.dgSelectedParameters.ReadOnly = True
        Me.dgSelectedParameters.RowHeadersVisible = False
        Me.dgSelectedParameters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgSelectedParameters.Size = New System.Drawing.Size(303, 468)
        Me.dgSelectedParameters.TabIndex = 0
        '
        'buttonCancel
        '
        Me.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.buttonCancel.Location = New System.Drawing.Point(652, 567)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(75, 23)
        Me.buttonCancel.TabIndex = 3
        Me.buttonCancel.Text = "&Cancel"
        '
        'buttonOK
        '
        Me.buttonOK.Location = New System.Drawing.Point(571, 567)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(75, 23)
        Me.buttonOK.TabIndex = 2
        Me.buttonOK.Text = "&Run"
        Me.buttonOK.UseVisualStyleBackColor = True
        '
        'FormElementParameters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(767, 602)
        Me.Controls.Add(Me.groupBoxMain)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.buttonOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(75, 75)
        Me.Name = "FormElementParameters"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Element Parameters"
        Me.cmInstanceParameters.ResumeLayout(False)
        Me.groupBoxMain.ResumeLayout(False)
        Me.groupBoxMain.PerformLayout()
        CType(Me.dgAvailableParameters, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgSelectedParameters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgAvailableParameters As System.Windows.Forms.DataGridView
    Friend WithEvents dgSelectedParameters As System.Windows.Forms.DataGridView
    Friend WithEvents labelAvailableParameters As System.Windows.Forms.Label
    Friend WithEvents cmInstanceParameters As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ForWorkToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ForInfoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotSelectedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents buttonOK As System.Windows.Forms.Button
    Friend WithEvents buttonCancel As System.Windows.Forms.Button
    Friend WithEvents groupBoxMain As System.Windows.Forms.GroupBox
    Friend WithEvents labelSelectedParameters As System.Windows.Forms.Label
    Friend WithEvents buttonAddPlus1 As System.Windows.Forms.Button
    Friend WithEvents buttonRemovePlus As System.Windows.Forms.Button
    Friend WithEvents buttonMoveDown As System.Windows.Forms.Button
    Friend WithEvents buttonMoveUp As System.Windows.Forms.Button
End Class
