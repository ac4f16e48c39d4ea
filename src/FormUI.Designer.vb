<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormUI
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormUI))
        Me.ofdBackupFileName = New System.Windows.Forms.OpenFileDialog()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.lblComMessage = New System.Windows.Forms.Label()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.sfdBackupFileName = New System.Windows.Forms.SaveFileDialog()
        Me.ofdDownloadFileName = New System.Windows.Forms.OpenFileDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FullBackupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FullRestoreToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestoreConfigToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestoreNameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbbRestoreName = New System.Windows.Forms.ToolStripComboBox()
        Me.RestoreNameOk = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.UpdateIndexerSoftware = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.COMToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.COMPORTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbbToolStripCOMports = New System.Windows.Forms.ToolStripComboBox()
        Me.FindPortsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblInfoMessage = New System.Windows.Forms.Label()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ofdBackupFileName
        '
        Me.ofdBackupFileName.DefaultExt = "backup"
        Me.ofdBackupFileName.Filter = "Backup files (*.backup)|*.backup"
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 115200
        '
        'lblComMessage
        '
        Me.lblComMessage.BackColor = System.Drawing.SystemColors.Window
        Me.lblComMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblComMessage.Location = New System.Drawing.Point(6, 88)
        Me.lblComMessage.Name = "lblComMessage"
        Me.lblComMessage.Size = New System.Drawing.Size(203, 21)
        Me.lblComMessage.TabIndex = 123
        Me.lblComMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(6, 52)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(458, 21)
        Me.ProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar.TabIndex = 133
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(470, 56)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 13)
        Me.Label4.TabIndex = 138
        Me.Label4.Text = "Progress"
        '
        'sfdBackupFileName
        '
        Me.sfdBackupFileName.AutoUpgradeEnabled = False
        Me.sfdBackupFileName.DefaultExt = "backup"
        Me.sfdBackupFileName.Filter = "Backup files (*.backup)|*.backup"
        '
        'ofdDownloadFileName
        '
        Me.ofdDownloadFileName.DefaultExt = "hex"
        Me.ofdDownloadFileName.Filter = "Hex files (*.hex)|*.hex"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.COMToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(527, 24)
        Me.MenuStrip1.TabIndex = 174
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FullBackupToolStripMenuItem, Me.FullRestoreToolStripMenuItem, Me.RestoreConfigToolStripMenuItem, Me.RestoreNameToolStripMenuItem, Me.ToolStripSeparator1, Me.UpdateIndexerSoftware, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'FullBackupToolStripMenuItem
        '
        Me.FullBackupToolStripMenuItem.Name = "FullBackupToolStripMenuItem"
        Me.FullBackupToolStripMenuItem.Size = New System.Drawing.Size(203, 22)
        Me.FullBackupToolStripMenuItem.Text = "Full Backup"
        '
        'FullRestoreToolStripMenuItem
        '
        Me.FullRestoreToolStripMenuItem.Name = "FullRestoreToolStripMenuItem"
        Me.FullRestoreToolStripMenuItem.Size = New System.Drawing.Size(203, 22)
        Me.FullRestoreToolStripMenuItem.Text = "Full Restore"
        '
        'RestoreConfigToolStripMenuItem
        '
        Me.RestoreConfigToolStripMenuItem.Name = "RestoreConfigToolStripMenuItem"
        Me.RestoreConfigToolStripMenuItem.Size = New System.Drawing.Size(203, 22)
        Me.RestoreConfigToolStripMenuItem.Text = "Restore Configuration"
        '
        'RestoreNameToolStripMenuItem
        '
        Me.RestoreNameToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbbRestoreName, Me.RestoreNameOk})
        Me.RestoreNameToolStripMenuItem.Name = "RestoreNameToolStripMenuItem"
        Me.RestoreNameToolStripMenuItem.Size = New System.Drawing.Size(203, 22)
        Me.RestoreNameToolStripMenuItem.Text = "Restore Name"
        '
        'cbbRestoreName
        '
        Me.cbbRestoreName.Name = "cbbRestoreName"
        Me.cbbRestoreName.Size = New System.Drawing.Size(75, 23)
        Me.cbbRestoreName.Text = "ALL"
        '
        'RestoreNameOk
        '
        Me.RestoreNameOk.Name = "RestoreNameOk"
        Me.RestoreNameOk.Size = New System.Drawing.Size(135, 22)
        Me.RestoreNameOk.Text = "Ok"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(200, 6)
        '
        'UpdateIndexerSoftware
        '
        Me.UpdateIndexerSoftware.Name = "UpdateIndexerSoftware"
        Me.UpdateIndexerSoftware.Size = New System.Drawing.Size(203, 22)
        Me.UpdateIndexerSoftware.Text = "Update Indexer Software"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(203, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'COMToolStripMenuItem
        '
        Me.COMToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.COMPORTToolStripMenuItem, Me.FindPortsToolStripMenuItem, Me.ConnectToolStripMenuItem})
        Me.COMToolStripMenuItem.Name = "COMToolStripMenuItem"
        Me.COMToolStripMenuItem.Size = New System.Drawing.Size(81, 20)
        Me.COMToolStripMenuItem.Text = "Connection"
        '
        'COMPORTToolStripMenuItem
        '
        Me.COMPORTToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbbToolStripCOMports})
        Me.COMPORTToolStripMenuItem.Name = "COMPORTToolStripMenuItem"
        Me.COMPORTToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.COMPORTToolStripMenuItem.Text = "COM PORT"
        '
        'cbbToolStripCOMports
        '
        Me.cbbToolStripCOMports.Name = "cbbToolStripCOMports"
        Me.cbbToolStripCOMports.Size = New System.Drawing.Size(121, 23)
        Me.cbbToolStripCOMports.Text = My.MySettings.Default.cbbToolStripCOMport
        '
        'FindPortsToolStripMenuItem
        '
        Me.FindPortsToolStripMenuItem.Name = "FindPortsToolStripMenuItem"
        Me.FindPortsToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.FindPortsToolStripMenuItem.Text = "Find Ports"
        '
        'ConnectToolStripMenuItem
        '
        Me.ConnectToolStripMenuItem.Name = "ConnectToolStripMenuItem"
        Me.ConnectToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.ConnectToolStripMenuItem.Text = "Connect"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(52, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'lblInfoMessage
        '
        Me.lblInfoMessage.BackColor = System.Drawing.SystemColors.Window
        Me.lblInfoMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblInfoMessage.Location = New System.Drawing.Point(215, 88)
        Me.lblInfoMessage.Name = "lblInfoMessage"
        Me.lblInfoMessage.Size = New System.Drawing.Size(303, 21)
        Me.lblInfoMessage.TabIndex = 175
        Me.lblInfoMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FormUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(527, 122)
        Me.Controls.Add(Me.lblInfoMessage)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.ProgressBar)
        Me.Controls.Add(Me.lblComMessage)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "FormUI"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "STM Indexer Upload/Download"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ofdBackupFileName As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents lblComMessage As System.Windows.Forms.Label
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents sfdBackupFileName As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ofdDownloadFileName As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents COMToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FindPortsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents COMPORTToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbbToolStripCOMports As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents FullBackupToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FullRestoreToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RestoreNameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbbRestoreName As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents lblInfoMessage As System.Windows.Forms.Label
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RestoreNameOk As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UpdateIndexerSoftware As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RestoreConfigToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
