' DeviceClassCollection.RegKey and Utils are shared: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-in Windows system of stubs/, which the test command points the registry and
''' SystemRoot at.
''' </summary>
Module TestSystem
    Public Const LiveRegKey As String = "SYSTEM\CurrentControlSet\Control\Class"

    ''' <summary>Scans the live system's devices, as the main window does.</summary>
    Public Function Scan() As DeviceCollection
        DeviceClassCollection.RegKey = LiveRegKey
        Return DeviceCollection.Create(Nothing)
    End Function

    Public Function Find(ByVal devs As DeviceCollection, ByVal desc As String) As Device
        Return devs.Find(Function(d) d.UnivoqueDescription = desc)
    End Function

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function
End Module
