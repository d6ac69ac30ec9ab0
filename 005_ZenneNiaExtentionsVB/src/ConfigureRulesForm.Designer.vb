<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigureRulesForm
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
        Me.buttonClose = New System.Windows.Forms.Button()
        Me.buttonSave = New System.Windows.Forms.Button()
        Me.buttonLoadDefault = New System.Windows.Forms.Button()
        Me.TableLayoutPanelBottomControls = New System.Windows.Forms.TableLayoutPanel()
        Me.buttonLoadFromFile = New System.Windows.Forms.Button()
        Me.buttonSaveFile = New System.Windows.Forms.Button()
        Me.openFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.saveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.ucConfigureRules = New ZenneNia.Extentions.VB.ConfigureRulesControl()
        Me.TableLayoutPanelMainControls = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanelBottomControls.SuspendLayout()
        Me.TableLayoutPanelMainControls.SuspendLayout()
        Me.SuspendLayout()
        '
        'buttonClose
        '
        Me.buttonClose.AutoSize = True
        Me.buttonClose.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonClose.Dock = System.Windows.Forms.DockStyle.Fill
        Me.buttonClose.Location = New System.Drawing.Point(328, 3)
        Me.buttonClose.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonClose.Name = "buttonClose"
        Me.buttonClose.Size = New System.Drawing.Size(70, 23)
        Me.buttonClose.TabIndex = 1
        Me.buttonClose.Text = "Cancel"
        Me.buttonClose.UseVisualStyleBackColor = True
        '
        'buttonSave
        '
        Me.buttonSave.AutoSize = True
        Me.buttonSave.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonSave.Dock = System.Windows.Forms.DockStyle.Fill
        Me.buttonSave.Location = New System.Drawing.Point(252, 3)
        Me.buttonSave.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonSave.Name = "buttonSave"
        Me.buttonSave.Size = New System.Drawing.Size(70, 23)
        Me.buttonSave.TabIndex = 1
        Me.buttonSave.Text = "Save"
        Me.buttonSave.UseVisualStyleBackColor = True
        '
        'buttonLoadDefault
        '
        Me.buttonLoadDefault.AutoSize = True
        Me.buttonLoadDefault.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonLoadDefault.Dock = System.Windows.Forms.DockStyle.Fill
        Me.buttonLoadDefault.Location = New System.Drawing.Point(3, 3)
        Me.buttonLoadDefault.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonLoadDefault.Name = "buttonLoadDefault"
        Me.buttonLoadDefault.Size = New System.Drawing.Size(78, 23)
        Me.buttonLoadDefault.TabIndex = 1
        Me.buttonLoadDefault.Text = "Load Default"
        Me.buttonLoadDefault.UseVisualStyleBackColor = True
        '
        'TableLayoutPanelBottomControls
        '
        Me.TableLayoutPanelBottomControls.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanelBottomControls.AutoSize = True
        Me.TableLayoutPanelBottomControls.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanelBottomControls.ColumnCount = 5
        Me.TableLayoutPanelBottomControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanelBottomControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanelBottomControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanelBottomControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanelBottomControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanelBottomControls.Controls.Add(Me.buttonClose, 4, 0)
        Me.TableLayoutPanelBottomControls.Controls.Add(Me.buttonSave, 3, 0)
        Me.TableLayoutPanelBottomControls.Controls.Add(Me.buttonLoadFromFile, 1, 0)
        Me.TableLayoutPanelBottomControls.Controls.Add(Me.buttonLoadDefault, 0, 0)
        Me.TableLayoutPanelBottomControls.Controls.Add(Me.buttonSaveFile, 2, 0)
        Me.TableLayoutPanelBottomControls.Location = New System.Drawing.Point(360, 314)
        Me.TableLayoutPanelBottomControls.Name = "TableLayoutPanelBottomControls"
        Me.TableLayoutPanelBottomControls.RowCount = 1
        Me.TableLayoutPanelBottomControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelBottomControls.Size = New System.Drawing.Size(401, 29)
        Me.TableLayoutPanelBottomControls.TabIndex = 2
        '
        'buttonLoadFromFile
        '
        Me.buttonLoadFromFile.AutoSize = True
        Me.buttonLoadFromFile.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonLoadFromFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.buttonLoadFromFile.Location = New System.Drawing.Point(87, 3)
        Me.buttonLoadFromFile.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonLoadFromFile.Name = "buttonLoadFromFile"
        Me.buttonLoadFromFile.Size = New System.Drawing.Size(80, 23)
        Me.buttonLoadFromFile.TabIndex = 1
        Me.buttonLoadFromFile.Text = "Load from file"
        Me.buttonLoadFromFile.UseVisualStyleBackColor = True
        '
        'buttonSaveFile
        '
        Me.buttonSaveFile.AutoSize = True
        Me.buttonSaveFile.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonSaveFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.buttonSaveFile.Location = New System.Drawing.Point(173, 3)
        Me.buttonSaveFile.MinimumSize = New System.Drawing.Size(70, 23)
        Me.buttonSaveFile.Name = "buttonSaveFile"
        Me.buttonSaveFile.Size = New System.Drawing.Size(73, 23)
        Me.buttonSaveFile.TabIndex = 1
        Me.buttonSaveFile.Text = "Save to File"
        Me.buttonSaveFile.UseVisualStyleBackColor = True
        '
        'saveFileDialog
        '
        Me.saveFileDialog.DefaultExt = "xml"
        '
        'ucConfigureRules
        '
        Me.ucConfigureRules.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucConfigureRules.Location = New System.Drawing.Point(3, 3)
        Me.ucConfigureRules.Name = "ucConfigureRules"
        Me.ucConfigureRules.Size = New System.Drawing.Size(758, 305)
        Me.ucConfigureRules.TabIndex = 0
        '
        'TableLayoutPanelMainControls
        '
        Me.TableLayoutPanelMainControls.ColumnCount = 1
        Me.TableLayoutPanelMainControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelMainControls.Controls.Add(Me.ucConfigureRules, 0, 0)
        Me.TableLayoutPanelMainControls.Controls.Add(Me.TableLayoutPanelBottomControls, 0, 1)
        Me.TableLayoutPanelMainControls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanelMainControls.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanelMainControls.Name = "TableLayoutPanelMainControls"
        Me.TableLayoutPanelMainControls.RowCount = 2
        Me.TableLayoutPanelMainControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelMainControls.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanelMainControls.Size = New System.Drawing.Size(764, 346)
        Me.TableLayoutPanelMainControls.TabIndex = 3
        '
        'ConfigureRulesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(764, 346)
        Me.Controls.Add(Me.TableLayoutPanelMainControls)
        Me.Name = "ConfigureRulesForm"
        Me.ShowIcon = False
        Me.Text = "ConfigureRulesForm"
        Me.TableLayoutPanelBottomControls.ResumeLayout(False)
        Me.TableLayoutPanelBottomControls.PerformLayout()
        Me.TableLayoutPanelMainControls.ResumeLayout(False)
        Me.TableLayoutPanelMainControls.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ucConfigureRules As ConfigureRulesControl
    Friend WithEvents buttonClose As System.Windows.Forms.Button
    Friend WithEvents buttonSave As System.Windows.Forms.Button
    Friend WithEvents buttonLoadDefault As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanelBottomControls As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents buttonLoadFromFile As System.Windows.Forms.Button
    Friend WithEvents buttonSaveFile As System.Windows.Forms.Button
    Friend WithEvents openFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents saveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents TableLayoutPanelMainControls As System.Windows.Forms.TableLayoutPanel
End Class
