<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormArrayLevelDataTable
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            FormSettingsManager.SaveFormData(Me)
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
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.comboBoxLegenComponentViews = New System.Windows.Forms.ComboBox()
        Me.labelLegendComponentView = New System.Windows.Forms.Label()
        Me.groupBoxSelectAndArray = New System.Windows.Forms.GroupBox()
        Me.buttonGroupingLeft = New System.Windows.Forms.Button()
        Me.buttonFamilyRight = New System.Windows.Forms.Button()
        Me.buttonQuantityDown = New System.Windows.Forms.Button()
        Me.groupBoxLegendData = New System.Windows.Forms.GroupBox()
        Me.labelCategoryCount = New System.Windows.Forms.Label()
        Me.labelCategoryCountV = New System.Windows.Forms.Label()
        Me.labelElementCount = New System.Windows.Forms.Label()
        Me.labelElementTypesCountV = New System.Windows.Forms.Label()
        Me.labelElementCountV = New System.Windows.Forms.Label()
        Me.labelElementTypesCount = New System.Windows.Forms.Label()
        Me.buttonAdjustView = New System.Windows.Forms.Button()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.groupBoxSelectAndArray.SuspendLayout()
        Me.groupBoxLegendData.SuspendLayout()
        Me.SuspendLayout()
        '
        'buttonCancel
        '
        Me.buttonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.buttonCancel.Location = New System.Drawing.Point(274, 344)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(81, 23)
        Me.buttonCancel.TabIndex = 9
        Me.buttonCancel.Text = "Cancel"
        '
        'comboBoxLegenComponentViews
        '
        Me.comboBoxLegenComponentViews.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboBoxLegenComponentViews.FormattingEnabled = True
        Me.comboBoxLegenComponentViews.Location = New System.Drawing.Point(217, 169)
        Me.comboBoxLegenComponentViews.Name = "comboBoxLegenComponentViews"
        Me.comboBoxLegenComponentViews.Size = New System.Drawing.Size(135, 21)
        Me.comboBoxLegenComponentViews.TabIndex = 2007
        '
        'labelLegendComponentView
        '
        Me.labelLegendComponentView.AutoSize = True
        Me.labelLegendComponentView.Location = New System.Drawing.Point(29, 172)
        Me.labelLegendComponentView.Name = "labelLegendComponentView"
        Me.labelLegendComponentView.Size = New System.Drawing.Size(126, 13)
        Me.labelLegendComponentView.TabIndex = 2006
        Me.labelLegendComponentView.Text = "Legend Component View"
        '
        'groupBoxSelectAndArray
        '
        Me.groupBoxSelectAndArray.Controls.Add(Me.buttonGroupingLeft)
        Me.groupBoxSelectAndArray.Controls.Add(Me.buttonFamilyRight)
        Me.groupBoxSelectAndArray.Controls.Add(Me.buttonQuantityDown)
        Me.groupBoxSelectAndArray.Location = New System.Drawing.Point(32, 202)
        Me.groupBoxSelectAndArray.Name = "groupBoxSelectAndArray"
        Me.groupBoxSelectAndArray.Size = New System.Drawing.Size(323, 107)
        Me.groupBoxSelectAndArray.TabIndex = 2005
        Me.groupBoxSelectAndArray.TabStop = False
        Me.groupBoxSelectAndArray.Text = "Legend and Model Data"
        '
        'buttonGroupingLeft
        '
        Me.buttonGroupingLeft.Location = New System.Drawing.Point(6, 41)
        Me.buttonGroupingLeft.Name = "buttonGroupingLeft"
        Me.buttonGroupingLeft.Size = New System.Drawing.Size(150, 23)
        Me.buttonGroupingLeft.TabIndex = 0
        Me.buttonGroupingLeft.Text = "buttonGroupingLeft"
        Me.buttonGroupingLeft.UseVisualStyleBackColor = True
        '
        'buttonFamilyRight
        '
        Me.buttonFamilyRight.Location = New System.Drawing.Point(167, 41)
        Me.buttonFamilyRight.Name = "buttonFamilyRight"
        Me.buttonFamilyRight.Size = New System.Drawing.Size(150, 23)
        Me.buttonFamilyRight.TabIndex = 0
        Me.buttonFamilyRight.Text = "buttonFamilyRight"
        Me.buttonFamilyRight.UseVisualStyleBackColor = True
        '
        'buttonQuantityDown
        '
        Me.buttonQuantityDown.Location = New System.Drawing.Point(6, 70)
        Me.buttonQuantityDown.Name = "buttonQuantityDown"
        Me.buttonQuantityDown.Size = New System.Drawing.Size(311, 23)
        Me.buttonQuantityDown.TabIndex = 0
        Me.buttonQuantityDown.Text = "buttonQuantityDown"
        Me.buttonQuantityDown.UseVisualStyleBackColor = True
        '
        'groupBoxLegendData
        '
        Me.groupBoxLegendData.Controls.Add(Me.labelCategoryCount)
        Me.groupBoxLegendData.Controls.Add(Me.labelCategoryCountV)
        Me.groupBoxLegendData.Controls.Add(Me.labelElementCount)
        Me.groupBoxLegendData.Controls.Add(Me.labelElementTypesCountV)
        Me.groupBoxLegendData.Controls.Add(Me.labelElementCountV)
        Me.groupBoxLegendData.Controls.Add(Me.labelElementTypesCount)
        Me.groupBoxLegendData.Location = New System.Drawing.Point(32, 23)
        Me.groupBoxLegendData.Name = "groupBoxLegendData"
        Me.groupBoxLegendData.Size = New System.Drawing.Size(323, 131)
        Me.groupBoxLegendData.TabIndex = 2005
        Me.groupBoxLegendData.TabStop = False
        Me.groupBoxLegendData.Text = "Legend and Model Data"
        '
        'labelCategoryCount
        '
        Me.labelCategoryCount.AutoSize = True
        Me.labelCategoryCount.Location = New System.Drawing.Point(15, 29)
        Me.labelCategoryCount.Name = "labelCategoryCount"
        Me.labelCategoryCount.Size = New System.Drawing.Size(49, 13)
        Me.labelCategoryCount.TabIndex = 0
        Me.labelCategoryCount.Text = "Category"
        '
        'labelCategoryCountV
        '
        Me.labelCategoryCountV.AutoSize = True
        Me.labelCategoryCountV.Location = New System.Drawing.Point(200, 29)
        Me.labelCategoryCountV.Name = "labelCategoryCountV"
        Me.labelCategoryCountV.Size = New System.Drawing.Size(27, 13)
        Me.labelCategoryCountV.TabIndex = 0
        Me.labelCategoryCountV.Text = "N/A"
        '
        'labelElementCount
        '
        Me.labelElementCount.AutoSize = True
        Me.labelElementCount.Location = New System.Drawing.Point(15, 73)
        Me.labelElementCount.Name = "labelElementCount"
        Me.labelElementCount.Size = New System.Drawing.Size(76, 13)
        Me.labelElementCount.TabIndex = 0
        Me.labelElementCount.Text = "Element Count"
        '
        'labelElementTypesCountV
        '
        Me.labelElementTypesCountV.AutoSize = True
        Me.labelElementTypesCountV.Location = New System.Drawing.Point(200, 51)
        Me.labelElementTypesCountV.Name = "labelElementTypesCountV"
        Me.labelElementTypesCountV.Size = New System.Drawing.Size(27, 13)
        Me.labelElementTypesCountV.TabIndex = 0
        Me.labelElementTypesCountV.Text = "N/A"
        '
        'labelElementCountV
        '
        Me.labelElementCountV.AutoSize = True
        Me.labelElementCountV.Location = New System.Drawing.Point(200, 73)
        Me.labelElementCountV.Name = "labelElementCountV"
        Me.labelElementCountV.Size = New System.Drawing.Size(27, 13)
        Me.labelElementCountV.TabIndex = 0
        Me.labelElementCountV.Text = "N/A"
        '
        'labelElementTypesCount
        '
        Me.labelElementTypesCount.AutoSize = True
        Me.labelElementTypesCount.Location = New System.Drawing.Point(15, 51)
        Me.labelElementTypesCount.Name = "labelElementTypesCount"
        Me.labelElementTypesCount.Size = New System.Drawing.Size(108, 13)
        Me.labelElementTypesCount.TabIndex = 0
        Me.labelElementTypesCount.Text = "Element Types Count"
        '
        'buttonAdjustView
        '
        Me.buttonAdjustView.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonAdjustView.Location = New System.Drawing.Point(32, 344)
        Me.buttonAdjustView.Name = "buttonAdjustView"
        Me.buttonAdjustView.Size = New System.Drawing.Size(117, 23)
        Me.buttonAdjustView.TabIndex = 10
        Me.buttonAdjustView.Text = "Adjust View"
        '
        'buttonOK
        '
        Me.buttonOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonOK.Location = New System.Drawing.Point(187, 344)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(81, 23)
        Me.buttonOK.TabIndex = 8
        Me.buttonOK.Text = "OK"
        '
        'FormArrayLevelDataTable
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(394, 379)
        Me.Controls.Add(Me.comboBoxLegenComponentViews)
        Me.Controls.Add(Me.labelLegendComponentView)
        Me.Controls.Add(Me.groupBoxSelectAndArray)
        Me.Controls.Add(Me.groupBoxLegendData)
        Me.Controls.Add(Me.buttonAdjustView)
        Me.Controls.Add(Me.buttonOK)
        Me.Controls.Add(Me.buttonCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(75, 75)
        Me.Name = "FormArrayLevelDataTable"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Form1"
        Me.groupBoxSelectAndArray.ResumeLayout(False)
        Me.groupBoxLegendData.ResumeLayout(False)
        Me.groupBoxLegendData.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents buttonFamilyRight As System.Windows.Forms.Button
    Friend WithEvents buttonQuantityDown As System.Windows.Forms.Button
    Friend WithEvents buttonGroupingLeft As System.Windows.Forms.Button
    Friend WithEvents buttonOK As System.Windows.Forms.Button
    Friend WithEvents buttonCancel As System.Windows.Forms.Button
    Friend WithEvents buttonAdjustView As System.Windows.Forms.Button
    Protected WithEvents groupBoxLegendData As System.Windows.Forms.GroupBox
    Friend WithEvents labelCategoryCount As System.Windows.Forms.Label
    Public WithEvents labelCategoryCountV As System.Windows.Forms.Label
    Friend WithEvents labelElementCount As System.Windows.Forms.Label
    Protected WithEvents labelElementTypesCountV As System.Windows.Forms.Label
    Protected WithEvents labelElementCountV As System.Windows.Forms.Label
    Friend WithEvents labelElementTypesCount As System.Windows.Forms.Label
    Protected WithEvents groupBoxSelectAndArray As System.Windows.Forms.GroupBox
    Protected WithEvents comboBoxLegenComponentViews As System.Windows.Forms.ComboBox
    Friend WithEvents labelLegendComponentView As System.Windows.Forms.Label
End Class
