<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
 Partial Class FormConfgirueFilter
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
    Private Sub InitializeComponent()
        Me.ElementFilterControl1 = New ZenneNia.Extentions.VB.ElementFilterControl()
        Me.SuspendLayout()
        '
        'ElementFilterControl1
        '
        Me.ElementFilterControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ElementFilterControl1.CancelButtonText = "Cancel"
        Me.ElementFilterControl1.CancelButtonVisible = True
        Me.ElementFilterControl1.Location = New System.Drawing.Point(0, 0)
        Me.ElementFilterControl1.Name = "ElementFilterControl1"
        Me.ElementFilterControl1.OkButtonText = "OK"
        Me.ElementFilterControl1.Size = New System.Drawing.Size(176, 297)
        Me.ElementFilterControl1.TabIndex = 0
        '
        'FormConfgirueFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(175, 295)
        Me.Controls.Add(Me.ElementFilterControl1)
        Me.Location = New System.Drawing.Point(50, 50)
        Me.MinimumSize = New System.Drawing.Size(183, 322)
        Me.Name = "FormConfgirueFilter"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Configure Filter"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ElementFilterControl1 As ZenneNia.Extentions.VB.ElementFilterControl
End Class
