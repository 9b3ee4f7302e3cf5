Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading

''' <summary>
''' Runs against a scanned system with a network adapter and a wireless adapter, both from OEM INFs,
''' and an audio device.
''' </summary>
Public Class BackupTests
    ''' <summary>
    ''' Device names as UnivoqueDescription gives them: DriverDesc followed by its key name in
    ''' brackets.
    ''' </summary>
    Private Const NetName As String = "Sample Network Adapter (0000)"
    Private Const AudioName As String = "Sample Audio Device (0000)"

    ''' <summary>A disk on which nothing fits.</summary>
    Private Class FullDisk
        Inherits BRStdFileManager
        Implements BRFileManager

        Public Sub New(ByVal dir As String)
            MyBase.New(dir)
        End Sub

        ''' <summary>
        ''' Re-implementing BRFileManager.AvailableSpace binds the interface member to this Shadows
        ''' method, so a call through the interface gets 1 and not the base class's value.
        ''' </summary>
        Public Shadows Function AvailableSpace() As Long Implements BRFileManager.AvailableSpace
            Return 1
        End Function
    End Class

    ' The ticked devices, as the main window takes them.
    Private Function Ticked(ByVal devs As DeviceCollection, ByVal ParamArray names() As String) As DeviceCollection
        ' Only the named devices get a key. Create then keeps just those whose "Selected" is True,
        ' in collection order.
        For Each name As String In names
            Find(devs, name).ExtendedInfo("Selected") = True
        Next
        Return DeviceCollection.Create(devs, "Selected", True)
    End Function

    ''' <summary>
    ''' The same settings as frmMain.btnBackup_Click, so tests follow the window's backup path.
    ''' </summary>
    Private Function NewBackup(ByVal devs As DeviceCollection, ByVal folder As String) As DeviceBackup
        Dim bk As New DeviceBackup(devs, folder, Nothing)
        bk.BackupPathFormat = Nothing
        bk.DevicePathFormat = Nothing
        bk.FileManager = New BRStdFileManager(folder)
        Return bk
    End Function

    ''' <summary>
    ''' folder\ComputerName\today as dd-MM-yyyy, where device folders are created.
    ''' </summary>
    Private Function BackupDir(ByVal folder As String) As String
        Return Path.Combine(folder, Utils.ComputerName, DateTime.Today.ToString("dd-MM-yyyy"))
    End Function

    <Fact>
    Public Sub SelectionByFilterTicksTheMatchingDevices()
        Dim devs As DeviceCollection = Scan()
        ' Each call replaces the previous selection, because non-matching devices are set to
        ' False. The names are sorted, and count must equal how many were ticked, or every device
        ' when the filter is Nothing.
        Dim selected As Func(Of DeviceFilter, String()) =
            Function(filter)
                Dim count As Integer = devs.SetDevicesProperties(filter, "Selected", GetType(Boolean), True, False)
                Dim names() As String = DeviceCollection.Create(devs, "Selected", True).ConvertAll(Function(d) d.UnivoqueDescription).ToArray()
                Array.Sort(names)
                Assert.Equal(If(filter Is Nothing, devs.Count, names.Length), count)
                Return names
            End Function
        Dim oem As DeviceFilter.DeviceFilterProviders = DeviceFilter.DeviceFilterProviders.Prov_Oem
        Dim all As DeviceFilter.DeviceFilterProviders = DeviceFilter.DeviceFilterProviders.Prov_All

        Assert.Equal({NetName, "Sample Wireless Adapter (0001)"}, selected(New DeviceFilter(False, oem, CType(-1, DevicePortability), Nothing)))
        Assert.Equal({AudioName}, selected(New DeviceFilter(False, DeviceFilter.DeviceFilterProviders.Prov_Others, CType(-1, DevicePortability), Nothing)))
        Assert.Equal({AudioName}, selected(New DeviceFilter(False, all, CType(-1, DevicePortability), devs.InternalClassCollection("MEDIA"))))
        ' Only the network adapter's INF has a CatalogFile entry in [Version].
        Assert.Equal({NetName}, selected(New DeviceFilter(True, all, CType(-1, DevicePortability), Nothing)))
        ' The audio INF lists a copied file that is not found, so Device.AddFile made it partial.
        Assert.Equal({AudioName}, selected(New DeviceFilter(False, all, DevicePortability.DCmp_Partial, Nothing)))
        Assert.Empty(selected(Nothing))
    End Sub

    <Fact>
    Public Sub BackupCopiesTheTickedDevicesAndWritesTheInfoFile()
        Dim folder As String = NewFolder()
        Dim devs As DeviceCollection = Scan()
        Dim bk As DeviceBackup = NewBackup(Ticked(devs, NetName, AudioName), folder)
        bk.Description = "Test backup"
        Dim ended As New ManualResetEvent(False)
        Dim processed As Integer = -1
        AddHandler bk.BackupEnded, Sub(sender, e)
                                       processed = e.TotalDevices
                                       ended.Set()
                                   End Sub

        Assert.True(bk.AsyncBackup())
        ' AsyncBackup returns at once; the wait ends when BackupEnded is raised, or fails after 20
        ' seconds.
        Assert.True(ended.WaitOne(20000))

        Assert.Equal(2, processed)
        Dim netDir As String = Path.Combine(BackupDir(folder), "Network adapters", NetName)
        ' The INF and the copied files, sorted because GetFiles gives no fixed order.
        Assert.Equal({"oem1.inf", "sampnet.sys", "sampnet_co.dll", "sampnetco.dll"},
                     Array.ConvertAll(Directory.GetFiles(netDir), Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.True(File.Exists(Path.Combine(BackupDir(folder), "Sound, video and game controllers", AudioName, "smplaud.sys")))
        Dim net As Device = Find(devs, NetName)
        ' Ticked shares the Device objects with devs, so the results the backup records are
        ' visible through the scan.
        Assert.True(CBool(net.ExtendedInfo("Backuped")))
        Assert.EndsWith(NetName, CStr(net.ExtendedInfo("BackupPath")))

        ' BackupInfo.dat holds a BRPackageInfo and then the DeviceCollection, read back in that
        ' order from one stream.
        Using info As New FileStream(Path.Combine(folder, Utils.ComputerName, "BackupInfo.dat"), FileMode.Open)
            Dim reader As New BinaryFormatter()
            Assert.Equal("Test backup", CType(reader.Deserialize(info), BRPackageInfo).Description)
            Dim saved As DeviceCollection = CType(reader.Deserialize(info), DeviceCollection)
            Assert.Equal({NetName, AudioName}, saved.ConvertAll(Function(d) d.UnivoqueDescription).ToArray())
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub BackupPathsDropWhatFileNamesMayNotHold()
        ' ':', '/' and '*' are dropped: "Sample" + " Adapter" + "1".
        Assert.Equal("Sample Adapter1", Utils.PathStringFilter("Sample: Adapter/1*"))
    End Sub

    <Fact>
    Public Sub RepeatedBackupRefusesToOverwriteUnlessAllowed()
        Dim folder As String = NewFolder()
        Dim devs As DeviceCollection = Ticked(Scan(), AudioName)
        NewBackup(devs, folder).Backup()
        Dim errors As New List(Of ExceptionEventArgs)

        Dim again As DeviceBackup = NewBackup(devs, folder)
        AddHandler again.BackupDeviceError, Sub(sender, e) errors.Add(e)
        again.Backup()
        ' The second run finds the files from the first and reports each one it would overwrite,
        ' the INF first. The backslashes are turned into slashes before the name is compared with
        ' the Path.Combine result.
        Assert.Equal(2, errors.Count)
        Assert.Equal(BackupRestoreErrorCodes.BRE_FileOverwiting, errors(0).Code)
        Assert.Equal(Path.Combine(BackupDir(folder), "Sound, video and game controllers", AudioName, "smplaud.inf"),
                     CStr(errors(0).Data("Filename")).Replace("\", "/"))

        errors.Clear()
        again = NewBackup(devs, folder)
        again.CanOverwrite = True
        AddHandler again.BackupDeviceError, Sub(sender, e) errors.Add(e)
        again.Backup()
        Assert.Empty(errors)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub LackOfSpaceStopsTheBackupBeforeAnyCopy()
        Dim folder As String = NewFolder()
        Dim bk As DeviceBackup = NewBackup(Ticked(Scan(), NetName), folder)
        bk.FileManager = New FullDisk(folder)
        Dim codes As New List(Of BackupRestoreErrorCodes)
        AddHandler bk.BackupError, Sub(sender, e) codes.Add(e.Code)

        ' Stops after the space check: one BRE_LackOfSpace and no folder created.
        bk.Backup()
        Assert.Equal({BackupRestoreErrorCodes.BRE_LackOfSpace}, codes.ToArray())
        Assert.Empty(Directory.GetFileSystemEntries(folder))

        ' An unforeseen failure, here a missing device list, is reported too.
        Dim missing As New DeviceBackup(Nothing, folder, Nothing)
        missing.FileManager = New BRStdFileManager(folder)
        AddHandler missing.BackupError, Sub(sender, e) codes.Add(e.Code)
        missing.Backup()
        Assert.Equal({BackupRestoreErrorCodes.BRE_LackOfSpace, BackupRestoreErrorCodes.BRE_Generic}, codes.ToArray())
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub CancelStopsBetweenDevicesWithoutInfoFile()
        Dim folder As String = NewFolder()
        Dim bk As DeviceBackup = NewBackup(Ticked(Scan(), NetName, AudioName), folder)
        Dim codes As New List(Of BackupRestoreErrorCodes)
        AddHandler bk.BackupError, Sub(sender, e) codes.Add(e.Code)
        ' Cancels right after the first device, the network adapter, so the audio class folder is
        ' never made.
        AddHandler bk.BackupEndDevice, Sub(sender, e) bk.BackupCanceled = True

        bk.Backup()
        Assert.Equal({BackupRestoreErrorCodes.BRE_OpCanceled}, codes.ToArray())
        Assert.True(Directory.Exists(Path.Combine(BackupDir(folder), "Network adapters", NetName)))
        Assert.False(Directory.Exists(Path.Combine(BackupDir(folder), "Sound, video and game controllers")))
        Assert.False(File.Exists(Path.Combine(folder, Utils.ComputerName, "BackupInfo.dat")))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub OfflineSystemReportsItsErrorsAndDisposeGoesBackToTheLiveSystem()
        Dim folder As String = NewFolder()
        Dim offline As DeviceBackupOffline = DeviceBackupOffline.Create(folder)
        ' An empty folder has no SYSTEM hive under System32\config.
        Assert.True(offline.HasPathError)
        offline.Dispose()

        ' With a hive file, loading it needs Windows (advapi32): here nothing is loaded.
        Directory.CreateDirectory(Path.Combine(folder, "System32", "config"))
        File.WriteAllText(Path.Combine(folder, "System32", "config", "SYSTEM"), "hive")
        offline = DeviceBackupOffline.Create(folder)
        Assert.False(offline.HasPathError Or offline.HasPrivilegeError)
        Assert.Null(offline.ComputerName)
        offline.UseOfflinePCName = True
        Assert.False(offline.UseOfflinePCName)

        ' Makes it look as if an offline system were in use; Dispose must restore both the live
        ' key and the Windows folder, which the Full portability found under the live folder
        ' proves.
        DeviceClassCollection.RegKey = "OfflineSystem\ControlSet001\Control\Class"
        Utils.InitUtils(folder)
        offline.Dispose()
        Assert.Equal(LiveRegKey, DeviceClassCollection.RegKey)
        Assert.Equal(DevicePortability.DCmp_Full, Find(DeviceCollection.Create(Nothing), NetName).PortabilityLevel)
        Directory.Delete(folder, True)
    End Sub
End Class
