<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmActivate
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmActivate))
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.picLogo = New System.Windows.Forms.PictureBox
        Me.lbMessage1 = New System.Windows.Forms.Label
        Me.lbAppName = New System.Windows.Forms.Label
        Me.lbDesc = New System.Windows.Forms.Label
        Me.lbMessage3 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txComNumber = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txAK = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.lbStatus = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lbVersion = New System.Windows.Forms.Label
        Me.lbMessage30days = New System.Windows.Forms.Label
        Me.tabControl = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.cmdCopy = New System.Windows.Forms.Button
        Me.lbMessage2 = New System.Windows.Forms.LinkLabel
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.lbDefaultServer = New System.Windows.Forms.Label
        Me.lbPort = New System.Windows.Forms.Label
        Me.lbMessage2_Network = New System.Windows.Forms.LinkLabel
        Me.lbNetworkNote = New System.Windows.Forms.Label
        Me.lbMessage4 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtServer = New System.Windows.Forms.TextBox
        Me.cbPortNumber = New System.Windows.Forms.ComboBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lbAssemblyVer = New System.Windows.Forms.Label
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabControl.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(289, 631)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(126, 26)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "Activate"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(438, 631)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(74, 26)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'picLogo
        '
        Me.picLogo.InitialImage = Nothing
        Me.picLogo.Location = New System.Drawing.Point(11, 11)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(80, 80)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picLogo.TabIndex = 7
        Me.picLogo.TabStop = False
        '
        'lbMessage1
        '
        Me.lbMessage1.Location = New System.Drawing.Point(7, 14)
        Me.lbMessage1.Name = "lbMessage1"
        Me.lbMessage1.Size = New System.Drawing.Size(480, 73)
        Me.lbMessage1.TabIndex = 30
        Me.lbMessage1.Text = "Your device is not fully licensed. You can use this trial license for evaluation " & _
            "purpose only. Trial license is limited to work on drawing of less than 700 object" & _
            "s in Model Space."
        '
        'lbAppName
        '
        Me.lbAppName.AutoSize = True
        Me.lbAppName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbAppName.Location = New System.Drawing.Point(187, 11)
        Me.lbAppName.Name = "lbAppName"
        Me.lbAppName.Size = New System.Drawing.Size(104, 15)
        Me.lbAppName.TabIndex = 31
        Me.lbAppName.Text = "Application Name"
        '
        'lbDesc
        '
        Me.lbDesc.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbDesc.AutoSize = True
        Me.lbDesc.Location = New System.Drawing.Point(11, 461)
        Me.lbDesc.Name = "lbDesc"
        Me.lbDesc.Size = New System.Drawing.Size(16, 13)
        Me.lbDesc.TabIndex = 35
        Me.lbDesc.Text = "..."
        '
        'lbMessage3
        '
        Me.lbMessage3.Location = New System.Drawing.Point(10, 227)
        Me.lbMessage3.Name = "lbMessage3"
        Me.lbMessage3.Size = New System.Drawing.Size(477, 58)
        Me.lbMessage3.TabIndex = 34
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 178)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Your Device Code"
        '
        'txComNumber
        '
        Me.txComNumber.Location = New System.Drawing.Point(10, 195)
        Me.txComNumber.Name = "txComNumber"
        Me.txComNumber.ReadOnly = True
        Me.txComNumber.Size = New System.Drawing.Size(390, 20)
        Me.txComNumber.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 287)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(186, 13)
        Me.Label2.TabIndex = 31
        Me.Label2.Text = "Enter or paste the Activation Key here"
        '
        'txAK
        '
        Me.txAK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txAK.Location = New System.Drawing.Point(10, 303)
        Me.txAK.Multiline = True
        Me.txAK.Name = "txAK"
        Me.txAK.Size = New System.Drawing.Size(477, 153)
        Me.txAK.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(103, 11)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(31, 15)
        Me.Label5.TabIndex = 33
        Me.Label5.Text = "App"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(103, 49)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(47, 15)
        Me.Label7.TabIndex = 35
        Me.Label7.Text = "Status"
        '
        'lbStatus
        '
        Me.lbStatus.AutoSize = True
        Me.lbStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbStatus.Location = New System.Drawing.Point(187, 49)
        Me.lbStatus.Name = "lbStatus"
        Me.lbStatus.Size = New System.Drawing.Size(102, 15)
        Me.lbStatus.TabIndex = 34
        Me.lbStatus.Text = "Trial - 15 days left"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(103, 30)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 15)
        Me.Label3.TabIndex = 38
        Me.Label3.Text = "Version"
        '
        'lbVersion
        '
        Me.lbVersion.AutoSize = True
        Me.lbVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbVersion.Location = New System.Drawing.Point(187, 30)
        Me.lbVersion.Name = "lbVersion"
        Me.lbVersion.Size = New System.Drawing.Size(68, 15)
        Me.lbVersion.TabIndex = 37
        Me.lbVersion.Text = "Version 1.2"
        '
        'lbMessage30days
        '
        Me.lbMessage30days.Location = New System.Drawing.Point(10, 14)
        Me.lbMessage30days.Name = "lbMessage30days"
        Me.lbMessage30days.Size = New System.Drawing.Size(397, 73)
        Me.lbMessage30days.TabIndex = 39
        Me.lbMessage30days.Text = "Your computer is not fully licensed. You can use this trial license for evaluatio" & _
            "n purpose only. Trial license will expire in 30 days after first usage." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.lbMessage30days.Visible = False
        '
        'tabControl
        '
        Me.tabControl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabControl.Controls.Add(Me.TabPage1)
        Me.tabControl.Controls.Add(Me.TabPage2)
        Me.tabControl.Location = New System.Drawing.Point(11, 97)
        Me.tabControl.Name = "tabControl"
        Me.tabControl.SelectedIndex = 0
        Me.tabControl.Size = New System.Drawing.Size(501, 528)
        Me.tabControl.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.cmdCopy)
        Me.TabPage1.Controls.Add(Me.lbMessage2)
        Me.TabPage1.Controls.Add(Me.lbDesc)
        Me.TabPage1.Controls.Add(Me.lbMessage3)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.txAK)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.txComNumber)
        Me.TabPage1.Controls.Add(Me.lbMessage1)
        Me.TabPage1.Controls.Add(Me.lbMessage30days)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(493, 502)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Single License"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'cmdCopy
        '
        Me.cmdCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCopy.Location = New System.Drawing.Point(406, 186)
        Me.cmdCopy.Name = "cmdCopy"
        Me.cmdCopy.Size = New System.Drawing.Size(81, 37)
        Me.cmdCopy.TabIndex = 5
        Me.cmdCopy.Text = "Copy To Clipboard"
        Me.cmdCopy.UseVisualStyleBackColor = True
        '
        'lbMessage2
        '
        Me.lbMessage2.LinkArea = New System.Windows.Forms.LinkArea(56, 10)
        Me.lbMessage2.Location = New System.Drawing.Point(13, 104)
        Me.lbMessage2.Name = "lbMessage2"
        Me.lbMessage2.Size = New System.Drawing.Size(474, 60)
        Me.lbMessage2.TabIndex = 4
        Me.lbMessage2.TabStop = True
        Me.lbMessage2.Text = resources.GetString("lbMessage2.Text")
        Me.lbMessage2.UseCompatibleTextRendering = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lbDefaultServer)
        Me.TabPage2.Controls.Add(Me.lbPort)
        Me.TabPage2.Controls.Add(Me.lbMessage2_Network)
        Me.TabPage2.Controls.Add(Me.lbNetworkNote)
        Me.TabPage2.Controls.Add(Me.lbMessage4)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.txtServer)
        Me.TabPage2.Controls.Add(Me.cbPortNumber)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(493, 462)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Network License"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'lbDefaultServer
        '
        Me.lbDefaultServer.AutoSize = True
        Me.lbDefaultServer.BackColor = System.Drawing.Color.White
        Me.lbDefaultServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbDefaultServer.ForeColor = System.Drawing.Color.Silver
        Me.lbDefaultServer.Location = New System.Drawing.Point(20, 47)
        Me.lbDefaultServer.Name = "lbDefaultServer"
        Me.lbDefaultServer.Size = New System.Drawing.Size(61, 12)
        Me.lbDefaultServer.TabIndex = 9
        Me.lbDefaultServer.Text = "<Current PC>"
        '
        'lbPort
        '
        Me.lbPort.AutoSize = True
        Me.lbPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbPort.Location = New System.Drawing.Point(365, 45)
        Me.lbPort.Name = "lbPort"
        Me.lbPort.Size = New System.Drawing.Size(31, 16)
        Me.lbPort.TabIndex = 47
        Me.lbPort.Text = " 567"
        '
        'lbMessage2_Network
        '
        Me.lbMessage2_Network.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbMessage2_Network.LinkArea = New System.Windows.Forms.LinkArea(28, 17)
        Me.lbMessage2_Network.Location = New System.Drawing.Point(15, 399)
        Me.lbMessage2_Network.Name = "lbMessage2_Network"
        Me.lbMessage2_Network.Size = New System.Drawing.Size(472, 45)
        Me.lbMessage2_Network.TabIndex = 10
        Me.lbMessage2_Network.TabStop = True
        Me.lbMessage2_Network.Text = "Please contact FENROTOR World at info@alvirio.com for more information to purchase a " & _
            "network license."
        Me.lbMessage2_Network.UseCompatibleTextRendering = True
        '
        'lbNetworkNote
        '
        Me.lbNetworkNote.Location = New System.Drawing.Point(14, 75)
        Me.lbNetworkNote.Name = "lbNetworkNote"
        Me.lbNetworkNote.Size = New System.Drawing.Size(473, 55)
        Me.lbNetworkNote.TabIndex = 32
        Me.lbNetworkNote.Text = "Note: Changing Server Name and Port Number will return all your active licenses. " & _
            "Then, FENROTOR World apps will request  new licenses from the new server."
        '
        'lbMessage4
        '
        Me.lbMessage4.Location = New System.Drawing.Point(14, 141)
        Me.lbMessage4.Name = "lbMessage4"
        Me.lbMessage4.Size = New System.Drawing.Size(339, 152)
        Me.lbMessage4.TabIndex = 31
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(132, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Server name or IP address"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(368, 22)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(66, 13)
        Me.Label6.TabIndex = 16
        Me.Label6.Text = "Port Number"
        '
        'txtServer
        '
        Me.txtServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServer.Location = New System.Drawing.Point(15, 42)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(344, 22)
        Me.txtServer.TabIndex = 2
        '
        'cbPortNumber
        '
        Me.cbPortNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPortNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbPortNumber.FormattingEnabled = True
        Me.cbPortNumber.Location = New System.Drawing.Point(401, 40)
        Me.cbPortNumber.Name = "cbPortNumber"
        Me.cbPortNumber.Size = New System.Drawing.Size(86, 24)
        Me.cbPortNumber.TabIndex = 8
        '
        'lbAssemblyVer
        '
        Me.lbAssemblyVer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbAssemblyVer.AutoSize = True
        Me.lbAssemblyVer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbAssemblyVer.Location = New System.Drawing.Point(12, 638)
        Me.lbAssemblyVer.Name = "lbAssemblyVer"
        Me.lbAssemblyVer.Size = New System.Drawing.Size(16, 13)
        Me.lbAssemblyVer.TabIndex = 39
        Me.lbAssemblyVer.Text = "..."
        '
        'frmActivate
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(524, 669)
        Me.Controls.Add(Me.lbAssemblyVer)
        Me.Controls.Add(Me.tabControl)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lbVersion)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lbStatus)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lbAppName)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmActivate"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FENROTOR World App License Activation"
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabControl.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lbMessage1 As System.Windows.Forms.Label
    Friend WithEvents lbAppName As System.Windows.Forms.Label
    Friend WithEvents lbMessage3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txComNumber As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txAK As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lbStatus As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lbVersion As System.Windows.Forms.Label
    Friend WithEvents lbDesc As System.Windows.Forms.Label
    Friend WithEvents lbMessage30days As System.Windows.Forms.Label
    Friend WithEvents tabControl As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents lbMessage4 As System.Windows.Forms.Label
    Friend WithEvents lbNetworkNote As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lbMessage2 As System.Windows.Forms.LinkLabel
    Friend WithEvents lbMessage2_Network As System.Windows.Forms.LinkLabel
    Friend WithEvents lbPort As System.Windows.Forms.Label
    Friend WithEvents cbPortNumber As System.Windows.Forms.ComboBox
    Friend WithEvents lbDefaultServer As System.Windows.Forms.Label
    Friend WithEvents lbAssemblyVer As System.Windows.Forms.Label
    Friend WithEvents cmdCopy As System.Windows.Forms.Button
End Class
