<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmActivateApps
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
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmActivateApps))
        lvApps = New ListView()
        ColumnHeader1 = New ColumnHeader()
        ColumnHeader2 = New ColumnHeader()
        ColumnHeader3 = New ColumnHeader()
        ColumnHeader4 = New ColumnHeader()
        colUpdate = New ColumnHeader()
        cmdCancel = New Button()
        cmdActivate = New Button()
        cmdOpen = New Button()
        lbLogo = New LinkLabel()
        picLogo = New PictureBox()
        cmdElevate = New Button()
        pbUpdate = New PictureBox()
        popupmenuOptions = New ContextMenuStrip(components)
        ShowUpdateAvailableOnlyToolStripMenuItem = New ToolStripMenuItem()
        UpdateNotificationToolStripMenuItem = New ToolStripMenuItem()
        lbNote = New LinkLabel()
        CType(picLogo, ComponentModel.ISupportInitialize).BeginInit()
        CType(pbUpdate, ComponentModel.ISupportInitialize).BeginInit()
        popupmenuOptions.SuspendLayout()
        SuspendLayout()
        ' 
        ' lvApps
        ' 
        lvApps.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lvApps.Columns.AddRange(New ColumnHeader() {ColumnHeader1, ColumnHeader2, ColumnHeader3, ColumnHeader4, colUpdate})
        lvApps.Font = New Drawing.Font("Microsoft Sans Serif", 9.75F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CByte(0))
        lvApps.FullRowSelect = True
        lvApps.GridLines = True
        lvApps.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lvApps.Location = New Drawing.Point(14, 76)
        lvApps.Margin = New Padding(4, 3, 4, 3)
        lvApps.MultiSelect = False
        lvApps.Name = "lvApps"
        lvApps.Size = New Drawing.Size(1003, 517)
        lvApps.Sorting = SortOrder.Ascending
        lvApps.TabIndex = 8
        lvApps.UseCompatibleStateImageBehavior = False
        lvApps.View = View.Details
        ' 
        ' ColumnHeader1
        ' 
        ColumnHeader1.Text = "Application"
        ColumnHeader1.Width = 180
        ' 
        ' ColumnHeader2
        ' 
        ColumnHeader2.Text = "Version"
        ColumnHeader2.Width = 100
        ' 
        ' ColumnHeader3
        ' 
        ColumnHeader3.Text = "License Status"
        ColumnHeader3.Width = 300
        ' 
        ' ColumnHeader4
        ' 
        ColumnHeader4.Text = "License Type"
        ColumnHeader4.Width = 150
        ' 
        ' colUpdate
        ' 
        colUpdate.Text = "Update"
        colUpdate.Width = 175
        ' 
        ' cmdCancel
        ' 
        cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdCancel.DialogResult = DialogResult.Cancel
        cmdCancel.Location = New Drawing.Point(880, 601)
        cmdCancel.Margin = New Padding(4, 3, 4, 3)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New Drawing.Size(138, 32)
        cmdCancel.TabIndex = 7
        cmdCancel.Text = "Close"
        cmdCancel.UseVisualStyleBackColor = True
        ' 
        ' cmdActivate
        ' 
        cmdActivate.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdActivate.Location = New Drawing.Point(710, 601)
        cmdActivate.Margin = New Padding(4, 3, 4, 3)
        cmdActivate.Name = "cmdActivate"
        cmdActivate.Size = New Drawing.Size(152, 32)
        cmdActivate.TabIndex = 6
        cmdActivate.Text = "Activate"
        cmdActivate.UseVisualStyleBackColor = True
        ' 
        ' cmdOpen
        ' 
        cmdOpen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdOpen.Location = New Drawing.Point(539, 601)
        cmdOpen.Margin = New Padding(4, 3, 4, 3)
        cmdOpen.Name = "cmdOpen"
        cmdOpen.Size = New Drawing.Size(152, 32)
        cmdOpen.TabIndex = 9
        cmdOpen.Text = "Open Folder"
        cmdOpen.UseVisualStyleBackColor = True
        ' 
        ' lbLogo
        ' 
        lbLogo.LinkArea = New LinkArea(56, 10)
        lbLogo.Location = New Drawing.Point(77, 14)
        lbLogo.Margin = New Padding(4, 0, 4, 0)
        lbLogo.Name = "lbLogo"
        lbLogo.Size = New Drawing.Size(707, 55)
        lbLogo.TabIndex = 12
        lbLogo.Text = "FENROTOR World" & vbCrLf & "https://alvirio.example" & vbCrLf & "info@alvirio.example"
        lbLogo.UseCompatibleTextRendering = True
        ' 
        ' picLogo
        ' 
        picLogo.Cursor = Cursors.Hand
        picLogo.InitialImage = Nothing
        picLogo.Location = New Drawing.Point(14, 14)
        picLogo.Margin = New Padding(4, 3, 4, 3)
        picLogo.Name = "picLogo"
        picLogo.Size = New Drawing.Size(56, 55)
        picLogo.SizeMode = PictureBoxSizeMode.Zoom
        picLogo.TabIndex = 11
        picLogo.TabStop = False
        ' 
        ' cmdElevate
        ' 
        cmdElevate.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdElevate.Image = CType(resources.GetObject("cmdElevate.Image"), Drawing.Image)
        cmdElevate.ImageAlign = ContentAlignment.MiddleLeft
        cmdElevate.Location = New Drawing.Point(209, 601)
        cmdElevate.Margin = New Padding(4, 3, 4, 3)
        cmdElevate.Name = "cmdElevate"
        cmdElevate.Size = New Drawing.Size(313, 32)
        cmdElevate.TabIndex = 9
        cmdElevate.Text = "Admin - Elevate Licenses To All Users"
        cmdElevate.UseVisualStyleBackColor = True
        ' 
        ' pbUpdate
        ' 
        pbUpdate.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pbUpdate.Image = CType(resources.GetObject("pbUpdate.Image"), Drawing.Image)
        pbUpdate.Location = New Drawing.Point(983, 14)
        pbUpdate.Margin = New Padding(4, 3, 4, 3)
        pbUpdate.Name = "pbUpdate"
        pbUpdate.Size = New Drawing.Size(34, 30)
        pbUpdate.SizeMode = PictureBoxSizeMode.CenterImage
        pbUpdate.TabIndex = 14
        pbUpdate.TabStop = False
        ' 
        ' popupmenuOptions
        ' 
        popupmenuOptions.Items.AddRange(New ToolStripItem() {ShowUpdateAvailableOnlyToolStripMenuItem, UpdateNotificationToolStripMenuItem})
        popupmenuOptions.Name = "popupmenuOptions"
        popupmenuOptions.Size = New Drawing.Size(224, 48)
        ' 
        ' ShowUpdateAvailableOnlyToolStripMenuItem
        ' 
        ShowUpdateAvailableOnlyToolStripMenuItem.Name = "ShowUpdateAvailableOnlyToolStripMenuItem"
        ShowUpdateAvailableOnlyToolStripMenuItem.Size = New Drawing.Size(223, 22)
        ShowUpdateAvailableOnlyToolStripMenuItem.Text = "Show Update Available Only"
        ' 
        ' UpdateNotificationToolStripMenuItem
        ' 
        UpdateNotificationToolStripMenuItem.Name = "UpdateNotificationToolStripMenuItem"
        UpdateNotificationToolStripMenuItem.Size = New Drawing.Size(223, 22)
        UpdateNotificationToolStripMenuItem.Text = "Enable Update Notification"
        ' 
        ' lbNote
        ' 
        lbNote.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lbNote.AutoSize = True
        lbNote.LinkArea = New LinkArea(0, 0)
        lbNote.Location = New Drawing.Point(18, 612)
        lbNote.Margin = New Padding(4, 0, 4, 0)
        lbNote.Name = "lbNote"
        lbNote.Size = New Drawing.Size(16, 15)
        lbNote.TabIndex = 15
        lbNote.Text = "..."
        ' 
        ' frmActivateApps
        ' 
        AutoScaleDimensions = New Drawing.SizeF(7.0F, 15.0F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = cmdCancel
        ClientSize = New Drawing.Size(1031, 647)
        Controls.Add(lbNote)
        Controls.Add(pbUpdate)
        Controls.Add(lbLogo)
        Controls.Add(picLogo)
        Controls.Add(cmdOpen)
        Controls.Add(lvApps)
        Controls.Add(cmdCancel)
        Controls.Add(cmdActivate)
        Controls.Add(cmdElevate)
        Margin = New Padding(4, 3, 4, 3)
        MaximizeBox = False
        MinimizeBox = False
        MinimumSize = New Drawing.Size(1047, 686)
        Name = "frmActivateApps"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "JTB World Apps"
        CType(picLogo, ComponentModel.ISupportInitialize).EndInit()
        CType(pbUpdate, ComponentModel.ISupportInitialize).EndInit()
        popupmenuOptions.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lvApps As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents cmdCancel As Button
    Friend WithEvents cmdActivate As Button
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents ColumnHeader4 As ColumnHeader
    Friend WithEvents cmdOpen As Button
    Friend WithEvents picLogo As PictureBox
    Friend WithEvents lbLogo As LinkLabel
    Friend WithEvents colUpdate As ColumnHeader
    Friend WithEvents cmdElevate As Button
    Friend WithEvents pbUpdate As PictureBox
    Friend WithEvents popupmenuOptions As ContextMenuStrip
    Friend WithEvents UpdateNotificationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowUpdateAvailableOnlyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents lbNote As LinkLabel
End Class
