Imports Microsoft.Win32
Imports System.IO

Namespace DeviceManagement
''' <summary>
''' Represents an installed driver: a subkey (0000, 0001, ...) of its class key, and the files
''' that its INF installs.
''' </summary>
<Serializable()> _
Public Class Device
    Implements IDisposable

    Private dv_Class As DeviceClass
    Private dv_KeyName As String
    Private dv_Desc As String
    Private dv_Provider As String
    Private dv_InfPath As String
    Private dv_Files As New List(Of DeviceFile)
    Private dv_Portability As DevicePortability = DevicePortability.DCmp_None
    Private dv_Signed As Boolean = False
    Private dv_ExtInfo As New Dictionary(Of String, Object)

    ''' <summary>Gets the device's class.</summary>
    Public ReadOnly Property ClassInfo() As DeviceClass
        Get
            Return dv_Class
        End Get
    End Property

    ''' <summary>Gets the driver's provider.</summary>
    Public ReadOnly Property ProviderName() As String
        Get
            Return dv_Provider
        End Get
    End Property

    ''' <summary>Gets a value that tells that the driver key has a DriverDesc.</summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return dv_Desc IsNot Nothing
        End Get
    End Property

    ''' <summary>Gets the driver description with its key's name, unique within its class.</summary>
    Public ReadOnly Property UnivoqueDescription() As String
        Get
            Return dv_Desc & " (" & dv_KeyName & ")"
        End Get
    End Property

    ''' <summary>Gets a value that tells that the driver was installed from a third-party INF.</summary>
    Public ReadOnly Property IsOemDriver() As Boolean
        Get
            Return dv_InfPath.StartsWith("oem", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>Gets the INF and the files that it copies, those that exist.</summary>
    Public ReadOnly Property DriverFiles() As List(Of DeviceFile)
        Get
            Return dv_Files
        End Get
    End Property

    ''' <summary>Gets the size of all the driver files.</summary>
    Public ReadOnly Property TotalFilesSize() As Long
        Get
            Dim retVal As Long = 0
            For Each f As DeviceFile In dv_Files
                retVal += f.Size
            Next
            Return retVal
        End Get
    End Property

    ''' <summary>Gets how far the driver can be backed up: its INF and every file it copies found.</summary>
    Public ReadOnly Property PortabilityLevel() As DevicePortability
        Get
            Return dv_Portability
        End Get
    End Property

    ''' <summary>Gets a value that tells that the INF names a catalog.</summary>
    Public ReadOnly Property IsDigitalSigned() As Boolean
        Get
            Return dv_Signed
        End Get
    End Property

    ''' <summary>Gets the values that other classes keep for this device.</summary>
    Public ReadOnly Property ExtendedInfo() As Dictionary(Of String, Object)
        Get
            Return dv_ExtInfo
        End Get
    End Property

    ' Use Create().
    Private Sub New(ByVal cls As DeviceClass, ByVal dKey As RegistryKey, ByVal keyName As String)
        dv_Class = cls
        dv_KeyName = keyName
        dv_Desc = CStr(dKey.GetValue("DriverDesc"))
        dv_Provider = CStr(dKey.GetValue("ProviderName", ""))
        dv_InfPath = CStr(dKey.GetValue("InfPath", ""))

        Dim infFile As DeviceFile = DeviceFile.Create(Path.Combine(Utils.WindowsDirectory, "inf", dv_InfPath), dv_InfPath)
        If infFile Is Nothing OrElse Not infFile.Exist Then Exit Sub
        dv_Files.Add(infFile)
        dv_Portability = DevicePortability.DCmp_Full
        Dim inf As Dictionary(Of String, List(Of String())) = ReadInf(infFile.FullName)

        For Each kv As String() In Section(inf, "Version")
            If kv(0).Equals("CatalogFile", StringComparison.OrdinalIgnoreCase) OrElse _
               kv(0).StartsWith("CatalogFile.", StringComparison.OrdinalIgnoreCase) Then dv_Signed = True
        Next

        ' CopyFiles names file-list sections, or one file as @name.
        Dim install As String = CStr(dKey.GetValue("InfSection", "")) & CStr(dKey.GetValue("InfSectionExt", ""))
        For Each kv As String() In Section(inf, install)
            If Not kv(0).Equals("CopyFiles", StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each item As String In kv(1).Split(","c)
                item = item.Trim()
                If item.StartsWith("@") Then
                    AddFile(inf, Nothing, item.Substring(1).Trim(), "")
                ElseIf item <> "" Then
                    ' A list line is "destination[,source]".
                    For Each fl As String() In Section(inf, item)
                        Dim names() As String = fl(1).Split(","c)
                        AddFile(inf, item, names(0).Trim(), If(names.Length > 1, names(1).Trim(), ""))
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Attempts to read a driver subkey of a class key; any failure gives Nothing.
    ''' </summary>
    Friend Shared Function Create(ByVal cls As DeviceClass, ByVal classKey As RegistryKey, ByVal keyName As String) As Device
        Dim dKey As RegistryKey = Nothing
        Try
            dKey = classKey.OpenSubKey(keyName, False)
            Return New Device(cls, dKey, keyName)
        Catch ex As Exception
            Return Nothing
        Finally
            If dKey IsNot Nothing Then dKey.Close()
        End Try
    End Function

    ' Lists an installed file under its source name; a missing one makes the driver partial.
    Private Sub AddFile(ByVal inf As Dictionary(Of String, List(Of String())), ByVal listSection As String, ByVal dest As String, ByVal source As String)
        Dim dir As String = DestinationDir(inf, listSection)
        Dim f As DeviceFile = Nothing
        If dir IsNot Nothing Then f = DeviceFile.Create(Path.Combine(dir, dest), If(source = "", dest, source))
        If f IsNot Nothing AndAlso f.Exist Then
            dv_Files.Add(f)
        Else
            dv_Portability = DevicePortability.DCmp_Partial
        End If
    End Sub

    ' The folder of a file list from [DestinationDirs]: its own entry, else DefaultDestDir.
    Private Shared Function DestinationDir(ByVal inf As Dictionary(Of String, List(Of String())), ByVal listSection As String) As String
        Dim dirs As String = Nothing
        Dim defaultDirs As String = "11"
        For Each kv As String() In Section(inf, "DestinationDirs")
            If kv(0).Equals(listSection, StringComparison.OrdinalIgnoreCase) Then dirs = kv(1)
            If kv(0).Equals("DefaultDestDir", StringComparison.OrdinalIgnoreCase) Then defaultDirs = kv(1)
        Next
        If dirs Is Nothing Then dirs = defaultDirs

        Dim parts() As String = dirs.Split(","c)
        Dim winDir As String = Utils.WindowsDirectory
        Dim retVal As String
        Select Case parts(0).Trim()
            Case "10" : retVal = winDir
            Case "11" : retVal = Path.Combine(winDir, "System32")
            Case "12" : retVal = Path.Combine(winDir, "System32", "drivers")
            Case "17" : retVal = Path.Combine(winDir, "inf")
            Case Else : Return Nothing
        End Select
        If parts.Length > 1 Then
            For Each subDir As String In parts(1).Trim().Split("\"c)
                retVal = Path.Combine(retVal, subDir)
            Next
        End If
        Return retVal
    End Function

    ' Reads an INF into its sections: each line as {key, value}, or {"", line} where it has no "=".
    Private Shared Function ReadInf(ByVal fileName As String) As Dictionary(Of String, List(Of String()))
        Dim retVal As New Dictionary(Of String, List(Of String()))(StringComparer.OrdinalIgnoreCase)
        Dim sect As List(Of String()) = Nothing
        For Each line As String In File.ReadAllLines(fileName)
            If line.Contains(";") Then line = line.Substring(0, line.IndexOf(";"c))
            line = line.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                Dim name As String = line.Substring(1, line.Length - 2).Trim()
                If Not retVal.TryGetValue(name, sect) Then
                    sect = New List(Of String())
                    retVal.Add(name, sect)
                End If
            ElseIf line <> "" AndAlso sect IsNot Nothing Then
                Dim eq As Integer = line.IndexOf("="c)
                If eq < 0 Then
                    sect.Add(New String() {"", line})
                Else
                    sect.Add(New String() {line.Substring(0, eq).Trim(), line.Substring(eq + 1).Trim()})
                End If
            End If
        Next
        Return retVal
    End Function

    Private Shared Function Section(ByVal inf As Dictionary(Of String, List(Of String())), ByVal name As String) As List(Of String())
        Dim retVal As List(Of String()) = Nothing
        If inf.TryGetValue(name, retVal) Then Return retVal
        Return New List(Of String())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        dv_Files.Clear()
        dv_ExtInfo.Clear()
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
