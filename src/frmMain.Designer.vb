<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lvDevices = New System.Windows.Forms.ListView()
        Me.cmbProvider = New System.Windows.Forms.ComboBox()
        Me.cmbClass = New System.Windows.Forms.ComboBox()
        Me.chkSigned = New System.Windows.Forms.CheckBox()
        Me.cmbPortability = New System.Windows.Forms.ComboBox()
        Me.btnSelect = New System.Windows.Forms.Button()
        Me.lblFolder = New System.Windows.Forms.Label()
        Me.txtFolder = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.chkOverwrite = New System.Windows.Forms.CheckBox()
        Me.btnBackup = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOffline = New System.Windows.Forms.Button()
        Me.btnLive = New System.Windows.Forms.Button()
        Me.pbProgress = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.SuspendLayout()
        '
        'lvDevices
        '
        Me.lvDevices.CheckBoxes = True
        Me.lvDevices.FullRowSelect = True
        Me.lvDevices.Location = New System.Drawing.Point(12, 12)
        Me.lvDevices.Name = "lvDevices"
        Me.lvDevices.Size = New System.Drawing.Size(860, 260)
        Me.lvDevices.View = System.Windows.Forms.View.Details
        Me.lvDevices.Columns.Add("Device", 230)
        Me.lvDevices.Columns.Add("Class", 130)
        Me.lvDevices.Columns.Add("Provider", 120)
        Me.lvDevices.Columns.Add("Portability", 90)
        Me.lvDevices.Columns.Add("OEM", 50)
        Me.lvDevices.Columns.Add("Signed", 60)
        Me.lvDevices.Columns.Add("Files", 50)
        Me.lvDevices.Columns.Add("Size", 80)
        '
        'cmbProvider
        '
        Me.cmbProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProvider.Items.AddRange(New Object() {"All providers", "OEM", "Others"})
        Me.cmbProvider.Location = New System.Drawing.Point(12, 282)
        Me.cmbProvider.Name = "cmbProvider"
        Me.cmbProvider.Size = New System.Drawing.Size(140, 21)
        '
        'cmbClass
        '
        Me.cmbClass.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbClass.Location = New System.Drawing.Point(162, 282)
        Me.cmbClass.Name = "cmbClass"
        Me.cmbClass.Size = New System.Drawing.Size(180, 21)
        '
        'chkSigned
        '
        Me.chkSigned.Location = New System.Drawing.Point(352, 282)
        Me.chkSigned.Name = "chkSigned"
        Me.chkSigned.Size = New System.Drawing.Size(100, 21)
        Me.chkSigned.Text = "Signed only"
        '
        'cmbPortability
        '
        Me.cmbPortability.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPortability.Items.AddRange(New Object() {"Any portability", "None", "Partial", "Full"})
        Me.cmbPortability.Location = New System.Drawing.Point(462, 282)
        Me.cmbPortability.Name = "cmbPortability"
        Me.cmbPortability.Size = New System.Drawing.Size(140, 21)
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(612, 280)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(90, 25)
        Me.btnSelect.Text = "Select"
        '
        'lblFolder
        '
        Me.lblFolder.Location = New System.Drawing.Point(12, 318)
        Me.lblFolder.Name = "lblFolder"
        Me.lblFolder.Size = New System.Drawing.Size(90, 21)
        Me.lblFolder.Text = "Backup folder:"
        '
        'txtFolder
        '
        Me.txtFolder.Location = New System.Drawing.Point(102, 315)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.Size = New System.Drawing.Size(500, 20)
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(612, 313)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(90, 25)
        Me.btnBrowse.Text = "Browse..."
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(12, 350)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(90, 21)
        Me.lblDescription.Text = "Description:"
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(102, 347)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(500, 20)
        '
        'chkOverwrite
        '
        Me.chkOverwrite.Location = New System.Drawing.Point(612, 347)
        Me.chkOverwrite.Name = "chkOverwrite"
        Me.chkOverwrite.Size = New System.Drawing.Size(90, 21)
        Me.chkOverwrite.Text = "Overwrite"
        '
        'btnBackup
        '
        Me.btnBackup.Location = New System.Drawing.Point(712, 313)
        Me.btnBackup.Name = "btnBackup"
        Me.btnBackup.Size = New System.Drawing.Size(75, 25)
        Me.btnBackup.Text = "Backup"
        '
        'btnCancel
        '
        Me.btnCancel.Enabled = False
        Me.btnCancel.Location = New System.Drawing.Point(797, 313)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.Text = "Cancel"
        '
        'btnOffline
        '
        Me.btnOffline.Location = New System.Drawing.Point(712, 280)
        Me.btnOffline.Name = "btnOffline"
        Me.btnOffline.Size = New System.Drawing.Size(75, 25)
        Me.btnOffline.Text = "Offline..."
        '
        'btnLive
        '
        Me.btnLive.Location = New System.Drawing.Point(797, 280)
        Me.btnLive.Name = "btnLive"
        Me.btnLive.Size = New System.Drawing.Size(75, 25)
        Me.btnLive.Text = "Live system"
        '
        'pbProgress
        '
        Me.pbProgress.Location = New System.Drawing.Point(12, 380)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(860, 15)
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 400)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(860, 18)
        '
        'lstLog
        '
        Me.lstLog.Location = New System.Drawing.Point(12, 422)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(860, 130)
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(884, 564)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lvDevices, Me.cmbProvider, Me.cmbClass, Me.chkSigned, _
            Me.cmbPortability, Me.btnSelect, Me.lblFolder, Me.txtFolder, Me.btnBrowse, Me.lblDescription, Me.txtDescription, _
            Me.chkOverwrite, Me.btnBackup, Me.btnCancel, Me.btnOffline, Me.btnLive, Me.pbProgress, Me.lblStatus, Me.lstLog})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "Drivers Backup"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lvDevices As System.Windows.Forms.ListView
    Friend WithEvents cmbProvider As System.Windows.Forms.ComboBox
    Friend WithEvents cmbClass As System.Windows.Forms.ComboBox
    Friend WithEvents chkSigned As System.Windows.Forms.CheckBox
    Friend WithEvents cmbPortability As System.Windows.Forms.ComboBox
    Friend WithEvents btnSelect As System.Windows.Forms.Button
    Friend WithEvents lblFolder As System.Windows.Forms.Label
    Friend WithEvents txtFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents chkOverwrite As System.Windows.Forms.CheckBox
    Friend WithEvents btnBackup As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOffline As System.Windows.Forms.Button
    Friend WithEvents btnLive As System.Windows.Forms.Button
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
End Class
