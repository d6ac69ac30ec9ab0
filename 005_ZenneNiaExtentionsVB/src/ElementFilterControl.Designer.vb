<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ElementFilterControl
    Inherits System.Windows.Forms.UserControl

    'UserControl is overriding Dispose to clean up the component list.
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
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Document")
        Dim ListViewItem2 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Level")
        Dim ListViewItem3 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Department")
        Dim ListViewItem4 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("RoomName")
        Dim ListViewItem5 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("RoomNumber")
        Dim ListViewItem6 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Category")
        Dim ListViewItem7 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Family")
        Dim ListViewItem8 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Type")
        Dim ListViewItem9 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Phase")
        Dim ListViewItem10 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Mark")
        Dim ListViewItem11 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Id")
        Dim ListViewItem12 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Functionality")
        Dim ListViewItem13 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("HostFamily")
        Dim ListViewItem14 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("HostType")
        Dim ListViewItem15 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("HostMark")
        Dim ListViewItem16 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("HostID")
        Dim ListViewItem17 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("SpaceName")
        Dim ListViewItem18 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("SpaceNumber")
        Dim ListViewItem19 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("ZoneName")
        Dim ListViewItem20 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("SystemType")
        Dim ListViewItem21 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("SystemName")
        Me.bottomnPanel = New System.Windows.Forms.Panel()
        Me.tableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.btCancel = New System.Windows.Forms.Button()
        Me.saveFilterButton = New System.Windows.Forms.Button()
        Me.btMoveDown = New System.Windows.Forms.Button()
        Me.btMoveUp = New System.Windows.Forms.Button()
        Me.filterLevelList = New System.Windows.Forms.ListView()
        Me.bottomnPanel.SuspendLayout()
        Me.tableLayoutPanel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'bottomnPanel
        '
        Me.bottomnPanel.Controls.Add(Me.tableLayoutPanel4)
        Me.bottomnPanel.Controls.Add(Me.btCancel)
        Me.bottomnPanel.Controls.Add(Me.saveFilterButton)
        Me.bottomnPanel.Controls.Add(Me.btMoveDown)
        Me.bottomnPanel.Controls.Add(Me.btMoveUp)
        Me.bottomnPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.bottomnPanel.Location = New System.Drawing.Point(0, 235)
        Me.bottomnPanel.Name = "bottomnPanel"
        Me.bottomnPanel.Size = New System.Drawing.Size(174, 64)
        Me.bottomnPanel.TabIndex = 2
        '
        'tableLayoutPanel4
        '
        Me.tableLayoutPanel4.AutoSize = True
        Me.tableLayoutPanel4.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tableLayoutPanel4.ColumnCount = 3
        Me.tableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tableLayoutPanel4.Controls.Add(Me.buttonCancel, 2, 0)
        Me.tableLayoutPanel4.Controls.Add(Me.buttonOK, 1, 0)
        Me.tableLayoutPanel4.Location = New System.Drawing.Point(0, 31)
        Me.tableLayoutPanel4.Name = "tableLayoutPanel4"
        Me.tableLayoutPanel4.RowCount = 1
        Me.tableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tableLayoutPanel4.Size = New System.Drawing.Size(172, 29)
        Me.tableLayoutPanel4.TabIndex = 7
        '
        'buttonCancel
        '
        Me.buttonCancel.AutoSize = True
        Me.buttonCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.buttonCancel.Location = New System.Drawing.Point(89, 3)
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
        Me.buttonOK.Location = New System.Drawing.Point(3, 3)
        Me.buttonOK.MinimumSize = New System.Drawing.Size(80, 0)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(80, 23)
        Me.buttonOK.TabIndex = 0
        Me.buttonOK.Text = "OK"
        Me.buttonOK.UseVisualStyleBackColor = True
        '
        'btCancel
        '
        Me.btCancel.Location = New System.Drawing.Point(22, 33)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(28, 23)
        Me.btCancel.TabIndex = 3
        Me.btCancel.Text = "&Cancel"
        Me.btCancel.UseVisualStyleBackColor = True
        Me.btCancel.Visible = False
        '
        'saveFilterButton
        '
        Me.saveFilterButton.Location = New System.Drawing.Point(9, 33)
        Me.saveFilterButton.Name = "saveFilterButton"
        Me.saveFilterButton.Size = New System.Drawing.Size(21, 23)
        Me.saveFilterButton.TabIndex = 2
        Me.saveFilterButton.Text = "&OK"
        Me.saveFilterButton.UseVisualStyleBackColor = True
        Me.saveFilterButton.Visible = False
        '
        'btMoveDown
        '
        Me.btMoveDown.Enabled = False
        Me.btMoveDown.Location = New System.Drawing.Point(89, 4)
        Me.btMoveDown.Name = "btMoveDown"
        Me.btMoveDown.Size = New System.Drawing.Size(80, 23)
        Me.btMoveDown.TabIndex = 1
        Me.btMoveDown.Text = "Move &Down"
        Me.btMoveDown.UseVisualStyleBackColor = True
        '
        'btMoveUp
        '
        Me.btMoveUp.Enabled = False
        Me.btMoveUp.Location = New System.Drawing.Point(3, 4)
        Me.btMoveUp.Name = "btMoveUp"
        Me.btMoveUp.Size = New System.Drawing.Size(80, 23)
        Me.btMoveUp.TabIndex = 0
        Me.btMoveUp.Text = "Move &Up"
        Me.btMoveUp.UseVisualStyleBackColor = True
        '
        'filterLevelList
        '
        Me.filterLevelList.CheckBoxes = True
        Me.filterLevelList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.filterLevelList.FullRowSelect = True
        Me.filterLevelList.HideSelection = False
        ListViewItem1.StateImageIndex = 0
        ListViewItem2.Checked = True
        ListViewItem2.StateImageIndex = 1
        ListViewItem3.StateImageIndex = 0
        ListViewItem4.StateImageIndex = 0
        ListViewItem5.StateImageIndex = 0
        ListViewItem6.Checked = True
        ListViewItem6.StateImageIndex = 1
        ListViewItem7.StateImageIndex = 0
        ListViewItem8.StateImageIndex = 0
        ListViewItem9.StateImageIndex = 0
        ListViewItem10.StateImageIndex = 0
        ListViewItem11.StateImageIndex = 0
        ListViewItem12.StateImageIndex = 0
        ListViewItem13.StateImageIndex = 0
        ListViewItem14.StateImageIndex = 0
        ListViewItem15.StateImageIndex = 0
        ListViewItem16.StateImageIndex = 0
        ListViewItem17.StateImageIndex = 0
        ListViewItem18.StateImageIndex = 0
        ListViewItem19.StateImageIndex = 0
        ListViewItem20.StateImageIndex = 0
        ListViewItem21.StateImageIndex = 0
        Me.filterLevelList.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem1, ListViewItem2, ListViewItem3, ListViewItem4, ListViewItem5, ListViewItem6, ListViewItem7, ListViewItem8, ListViewItem9, ListViewItem10, ListViewItem11, ListViewItem12, ListViewItem13, ListViewItem14, ListViewItem15, ListViewItem16, ListViewItem17, ListViewItem18, ListViewItem19, ListViewItem20, ListViewItem21})
        Me.filterLevelList.Location = New System.Drawing.Point(0, 0)
        Me.filterLevelList.Name = "filterLevelList"
        Me.filterLevelList.Size = New System.Drawing.Size(174, 235)
        Me.filterLevelList.TabIndex = 3
        Me.filterLevelList.UseCompatibleStateImageBehavior = False
        Me.filterLevelList.View = System.Windows.Forms.View.List
        '
        'ElementFilterControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Controls.Add(Me.filterLevelList)
        Me.Controls.Add(Me.bottomnPanel)
        Me.Name = "ElementFilterControl"
        Me.Size = New System.Drawing.Size(174, 299)
        Me.bottomnPanel.ResumeLayout(False)
        Me.bottomnPanel.PerformLayout()
        Me.tableLayoutPanel4.ResumeLayout(False)
        Me.tableLayoutPanel4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bottomnPanel As System.Windows.Forms.Panel
    Friend WithEvents filterLevelList As System.Windows.Forms.ListView
    Friend WithEvents btCancel As System.Windows.Forms.Button
    Friend WithEvents saveFilterButton As System.Windows.Forms.Button
    Friend WithEvents btMoveDown As System.Windows.Forms.Button
    Friend WithEvents btMoveUp As System.Windows.Forms.Button
    Private WithEvents tableLayoutPanel4 As System.Windows.Forms.TableLayoutPanel
    Public WithEvents buttonCancel As System.Windows.Forms.Button
    Public WithEvents buttonOK As System.Windows.Forms.Button
End Class
