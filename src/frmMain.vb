Imports Drivers_Backup.DeviceManagement
Imports Drivers_Backup.DeviceBackupRestore

''' <summary>
''' The main window: lists the system's devices, selects them and backs up their files.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Devices of the last scan, live or offline. Each ticked state lives in its device's
    ''' ExtendedInfo("Selected"), which btnSelect, the check boxes and btnBackup all read and write,
    ''' so a rescan drops every tick along with the old devices.
    ''' </summary>
    Private m_devices As DeviceCollection ' Devices of the scanned system
    Private m_offline As DeviceBackupOffline ' Offline system in use, if any
    Private WithEvents m_backup As DeviceBackup ' Backup running or last run

    ''' <summary>
    ''' RegKey must be set before the first scan, because DeviceClass.Create opens each class under
    ''' DeviceClassCollection.RegKey. Both filter combos start on their first entry, whose index
    ''' btnSelect casts straight into the filter's enums.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        DeviceClassCollection.RegKey = My.Settings.MainRegKey
        cmbProvider.SelectedIndex = 0
        cmbPortability.SelectedIndex = 0
        ScanDevices()
    End Sub

    ''' <summary>
    ''' The offline system is disposed first so that the live registry key and Windows folder are
    ''' back in place. m_devices always holds a collection here, because Load has already scanned.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        CloseOffline()
        m_devices.Dispose()
    End Sub

    ''' <summary>
    ''' Scans the current system and lists its valid devices and classes.
    ''' </summary>
    Private Sub ScanDevices()
        ' Device.Dispose clears each device's file list and ExtendedInfo, so the old collection is
        ' released before a new one replaces it.
        If m_devices IsNot Nothing Then m_devices.Dispose()
        m_devices = DeviceCollection.Create(AddressOf DeviceScanning)

        lvDevices.Items.Clear()
        For Each d As Device In m_devices
            Dim item As New ListViewItem(New String() {d.UnivoqueDescription, d.ClassInfo.ClassDescription, d.ProviderName, _
                d.PortabilityLevel.ToString(), d.IsOemDriver.ToString(), d.IsDigitalSigned.ToString(), _
                d.DriverFiles.Count.ToString(), d.TotalFilesSize.ToString()})
            item.Tag = d
            lvDevices.Items.Add(item)
        Next

        cmbClass.Items.Clear()
        cmbClass.Items.Add("Any class")
        For Each className As String In m_devices.InternalClassCollection.Keys
            cmbClass.Items.Add(className)
        Next
        cmbClass.SelectedIndex = 0
        lblStatus.Text = m_devices.Count & " devices found"
    End Sub

    ''' <summary>
    ''' Called once per class while Create reads it; currClassN counts from zero. For example,
    ''' currClassN 0 of 40 shows "1 of 40" and sets the bar to 1. Maximum is set before Value so the
    ''' value never falls outside the range. Refresh repaints the label while the scan is still
    ''' running.
    ''' </summary>
    Private Sub DeviceScanning(ByVal sender As Object, ByVal currClass As DeviceClass, ByVal currClassN As Integer, ByVal totalClasses As Integer)
        lblStatus.Text = String.Format("Reading {0}: {1} of {2}", currClass.ClassDescription, currClassN + 1, totalClasses)
        pbProgress.Maximum = totalClasses
        pbProgress.Value = currClassN + 1
        lblStatus.Refresh()
    End Sub

    ''' <summary>
    ''' This handler also fires when btnSelect sets Checked from ExtendedInfo; that writes back the
    ''' value that is already there.
    ''' </summary>
    Private Sub lvDevices_ItemChecked(ByVal sender As Object, ByVal e As ItemCheckedEventArgs) Handles lvDevices.ItemChecked
        CType(e.Item.Tag, Device).ExtendedInfo("Selected") = e.Item.Checked
    End Sub

    ''' <summary>
    ''' Sets "Selected" to True on matching devices and False on all others, so one selection
    ''' replaces the one before. With no filter, every device becomes False and count is the whole
    ''' collection.
    ''' </summary>
    Private Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelect.Click
        Dim devClass As DeviceClass = Nothing
        ' Index 0 is "Any class", which leaves devClass Nothing so that no class is filtered on.
        ' Other entries are InternalClassCollection keys, so the shown text looks up the class.
        If cmbClass.SelectedIndex > 0 Then devClass = m_devices.InternalClassCollection(CStr(cmbClass.SelectedItem))
        ' The portability list starts with "any", which the filter takes as -1.
        Dim filter As New DeviceFilter(chkSigned.Checked, CType(cmbProvider.SelectedIndex, DeviceFilter.DeviceFilterProviders), _
                                       CType(cmbPortability.SelectedIndex - 1, DevicePortability), devClass)
        Dim count As Integer = m_devices.SetDevicesProperties(filter, "Selected", GetType(Boolean), True, False)

        ' Every device holds a Boolean "Selected" after SetDevicesProperties, so CBool never meets
        ' a missing key here.
        For Each item As ListViewItem In lvDevices.Items
            item.Checked = CBool(CType(item.Tag, Device).ExtendedInfo("Selected"))
        Next
        lblStatus.Text = count & " devices selected"
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
        If dlgFolder.ShowDialog() = DialogResult.OK Then txtFolder.Text = dlgFolder.SelectedPath
    End Sub

    ''' <summary>
    ''' Only devices whose "Selected" is True are backed up. The files go to
    ''' folder\ComputerName\date\class description\device description, and the info file goes to
    ''' folder\ComputerName.
    ''' </summary>
    Private Sub btnBackup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBackup.Click
        Dim selected As DeviceCollection = DeviceCollection.Create(m_devices, "Selected", True)
        If selected.Count = 0 Then
            MessageBox.Show("No device is ticked.", Text)
            Return
        ElseIf txtFolder.Text = "" Then
            MessageBox.Show("No backup folder is chosen.", Text)
            Return
        End If

        m_backup = New DeviceBackup(selected, txtFolder.Text, Nothing)
        m_backup.Description = txtDescription.Text
        m_backup.CanOverwrite = chkOverwrite.Checked
        m_backup.BackupPathFormat = Nothing
        m_backup.DevicePathFormat = Nothing
        ' The file manager is asked for free space before anything is copied; too little space
        ' ends the backup with BRE_LackOfSpace and an empty folder.
        m_backup.FileManager = New BRStdFileManager(txtFolder.Text)
        lstLog.Items.Clear()
        ' Buttons are disabled before the asynchronous start, and only the BackupEnded handler
        ' enables them again.
        SetRunning(True)
        m_backup.AsyncBackup()
    End Sub

    ''' <summary>
    ''' Only raises a flag: the backup stops between devices with BRE_OpCanceled, writes no
    ''' BackupInfo.dat, and still ends with BackupEnded.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        m_backup.BackupCanceled = True
    End Sub

    Private Sub btnOffline_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOffline.Click
        If dlgFolder.ShowDialog() <> DialogResult.OK Then Return
        ' Any offline system already open is disposed before the new folder is loaded.
        CloseOffline()
        m_offline = DeviceBackupOffline.Create(dlgFolder.SelectedPath)

        ' Checks run in this order and the first one that matches is reported. A Nothing
        ' ComputerName means the hive was not loaded even though the folder and privileges passed.
        Dim problem As String = Nothing
        If m_offline Is Nothing Then
            problem = "The offline system can't be read."
        ElseIf m_offline.HasPathError Then
            problem = "No registry hive of a Windows system is in that folder."
        ElseIf m_offline.HasPrivilegeError Then
            problem = "The privileges to load the registry hive are missing."
        ElseIf m_offline.ComputerName Is Nothing Then
            problem = "The registry hive could not be loaded."
        End If

        If problem Is Nothing Then
            m_offline.UseOfflinePCName = True
            Text = "Drivers Backup - " & m_offline.ComputerName
        Else
            CloseOffline()
            MessageBox.Show(problem, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Runs in both cases: after success it reads the offline system, and after a failure
        ' CloseOffline has put the live one back.
        ScanDevices()
    End Sub

    Private Sub btnLive_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLive.Click
        CloseOffline()
        ScanDevices()
    End Sub

    ''' <summary>
    ''' Disposes the offline system, which puts the live one back.
    ''' </summary>
    Private Sub CloseOffline()
        ' Dispose sets RegKey and the Windows folder back to the live system.
        If m_offline IsNot Nothing Then m_offline.Dispose()
        m_offline = Nothing
        Text = "Drivers Backup"
    End Sub

    Private Sub SetRunning(ByVal running As Boolean)
        ' Blocks everything that would start a second operation or swap the device list
        ' mid-backup; only Cancel stays enabled.
        For Each c As Control In New Control() {btnSelect, btnBrowse, btnBackup, btnOffline, btnLive}
            c.Enabled = Not running
        Next
        btnCancel.Enabled = running
    End Sub

    ' The backup's events come on its own thread: the window is changed on its thread.
    Private Sub OnWindowThread(ByVal action As MethodInvoker)
        ' Invoke waits until the window thread has run the action, so log lines appear in the
        ' order the events are raised.
        Invoke(action)
    End Sub

    Private Sub m_backup_BackupStarted(ByVal sender As Object, ByVal e As OperationEventArgs) Handles m_backup.BackupStarted
        OnWindowThread(Sub()
                           pbProgress.Maximum = e.TotalDevices
                           pbProgress.Value = 0
                           lstLog.Items.Add("Backup of " & e.TotalDevices & " devices into " & e.OperationPath)
                       End Sub)
    End Sub

    Private Sub m_backup_BackupBeginDevice(ByVal sender As Object, ByVal e As DeviceEventArgs) Handles m_backup.BackupBeginDevice
        OnWindowThread(Sub() lstLog.Items.Add(e.Source.UnivoqueDescription))
    End Sub

    Private Sub m_backup_BackupFile(ByVal sender As Object, ByVal e As FileEventArgs) Handles m_backup.BackupFile
        OnWindowThread(Sub() lstLog.Items.Add("    " & e.FileName & " (" & e.Size & " bytes)"))
    End Sub

    Private Sub m_backup_BackupEndDevice(ByVal sender As Object, ByVal e As DeviceEventArgs) Handles m_backup.BackupEndDevice
        ' Math.Min keeps Value within Maximum, which a ProgressBar would otherwise reject with an
        ' exception.
        OnWindowThread(Sub() pbProgress.Value = Math.Min(pbProgress.Value + 1, pbProgress.Maximum))
    End Sub

    Private Sub m_backup_BackupDeviceError(ByVal sender As Object, ByVal e As ExceptionEventArgs) Handles m_backup.BackupDeviceError
        ' Built on the backup thread before the call. Data holds the details of the error, for
        ' example an overwrite gives "    Error BRE_FileOverwiting, Filename: …".
        Dim text As String = "    Error " & e.Code.ToString()
        For Each key As Object In e.Data.Keys
            text &= ", " & key.ToString() & ": " & e.Data(key).ToString()
        Next
        OnWindowThread(Sub() lstLog.Items.Add(text))
    End Sub

    Private Sub m_backup_BackupError(ByVal sender As Object, ByVal e As ExceptionEventArgs) Handles m_backup.BackupError
        OnWindowThread(Sub() lstLog.Items.Add("Backup error " & e.Code.ToString()))
    End Sub

    Private Sub m_backup_BackupEnded(ByVal sender As Object, ByVal e As OperationEventArgs) Handles m_backup.BackupEnded
        OnWindowThread(Sub()
                           lstLog.Items.Add(e.TotalDevices & " devices processed")
                           SetRunning(False)
                       End Sub)
    End Sub
End Class
