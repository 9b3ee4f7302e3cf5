''' <summary>
''' Checks a device scan against the registry under LiveRegKey and the files under SystemRoot. It
''' covers which classes the progress callback reports, which devices are listed, their portability,
''' OEM and signature flags, and their driver files and sizes. Each test sets
''' DeviceClassCollection.RegKey before scanning, either directly or through Scan, because that
''' setting is shared. Devices are picked out by UnivoqueDescription through Find.
''' </summary>
Public Class ScanTests
    <Fact>
    Public Sub ScanListsValidDevicesAndReportsEachClass()
        DeviceClassCollection.RegKey = LiveRegKey
        Dim classes As New List(Of String)
        Dim progress As New List(Of String)
        Dim devs As DeviceCollection = DeviceCollection.Create(
            Sub(sender, currClass, n, total)
                classes.Add(currClass.ClassName)
                progress.Add(n & "/" & total)
            End Sub)

        ' The callback's class order is not asserted, so the names are sorted before comparing.
        classes.Sort()
        ' The subkey "properties" is not a GUID and is skipped.
        Assert.Equal({"MEDIA", "Net"}, classes.ToArray())
        ' The count n starts at 0, so two GUID classes report 0/2 and then 1/2.
        Assert.Equal({"0/2", "1/2"}, progress.ToArray())
        Assert.Equal(3, devs.Count)
        Assert.Equal("Sound, video and game controllers", Find(devs, "Sample Audio Device (0000)").ClassInfo.ClassDescription)
        ' Assert.Same requires the device to hold the very ClassInfo object stored under "Net",
        ' not an equal copy.
        Assert.Same(devs.InternalClassCollection("Net"), Find(devs, "Sample Network Adapter (0000)").ClassInfo)
    End Sub

    <Fact>
    Public Sub PortabilityOemAndSignatureFollowTheInf()
        Dim devs As DeviceCollection = Scan()
        Dim net As Device = Find(devs, "Sample Network Adapter (0000)")
        Dim wlan As Device = Find(devs, "Sample Wireless Adapter (0001)")
        Dim audio As Device = Find(devs, "Sample Audio Device (0000)")

        Assert.Equal(DevicePortability.DCmp_Full, net.PortabilityLevel)
        Assert.Equal(DevicePortability.DCmp_None, wlan.PortabilityLevel)
        Assert.Equal(DevicePortability.DCmp_Partial, audio.PortabilityLevel)
        Assert.True(net.IsOemDriver And wlan.IsOemDriver)
        Assert.False(audio.IsOemDriver)
        Assert.True(net.IsDigitalSigned)
        Assert.False(audio.IsDigitalSigned)
    End Sub

    <Fact>
    Public Sub DriverFilesAreTheInfAndTheFilesFoundWithTheirOriginalNames()
        Dim devs As DeviceCollection = Scan()
        Dim names As Func(Of Device, String()) =
            Function(d) d.DriverFiles.ConvertAll(Function(f) f.OriginalFileName & ">" & f.Name).ToArray()

        Assert.Equal({"oem1.inf>oem1.inf", "sampnet_co.dll>sampnetco.dll", "sampnet.sys>sampnet.sys"},
                     names(Find(devs, "Sample Network Adapter (0000)")))
        Assert.Equal({"smplaud.inf>smplaud.inf", "smplaud.sys>smplaud.sys"}, names(Find(devs, "Sample Audio Device (0000)")))
        Assert.Empty(Find(devs, "Sample Wireless Adapter (0001)").DriverFiles)
        ' TotalFilesSize must equal the summed on-disk lengths of the device's .sys and .inf
        ' files.
        Assert.Equal(New FileInfo(Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "System32", "drivers", "smplaud.sys")).Length +
                     New FileInfo(Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "inf", "smplaud.inf")).Length,
                     Find(devs, "Sample Audio Device (0000)").TotalFilesSize)
    End Sub
End Class
