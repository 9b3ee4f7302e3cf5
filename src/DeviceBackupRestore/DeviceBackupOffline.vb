' Mounts the registry hive of another Windows installation under HKEY_LOCAL_MACHINE so that its
' device classes and computer name can be read as if it were the running system. Create calls the
' private constructor, which runs LoadRegistryFile (file check, AdjustPrivileges, unload of any
' old hive, RegLoadKey), then finds a control set, reads the computer name, and points the shared
' DeviceClassCollection.RegKey and Utils at the offline system. These shared settings stay
' redirected until Dispose unloads the hive and restores them. So one instance should be live at a
' time, and it must be disposed before local scanning resumes.
Imports System.IO
Imports Microsoft.Win32 ' For Registry

Namespace DeviceBackupRestore

    ''' <summary>
    ''' Represents a class for fetching data about a remote/offline system
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DeviceBackupOffline
        Implements IDisposable


#Region "Dll Privilege Methods"
        ' Declarations
        Private Structure LUID
            ''' <summary>
            ''' Two 32-bit halves make up the 64-bit identifier that LookupPrivilegeValue fills, so
            ''' the structure matches the native layout.
            ''' </summary>
            Dim UsedPart As Int32
            Dim IgnoredForNowHigh32BitPart As Int32
        End Structure
        ''' <summary>
        ''' Holds exactly one privilege entry inline, so PrivilegeCount must stay 1 for
        ''' AdjustTokenPrivileges to read it correctly.
        ''' </summary>
        Private Structure TOKEN_PRIVILEGES
            Dim PrivilegeCount As Int32
            Dim TheLuid As LUID
            Dim Attributes As Int32
        End Structure

        ''' <summary>
        ''' The token handle comes back as an Int32 and is passed on unchanged to
        ''' AdjustTokenPrivileges, whose declaration uses the same type.
        ''' </summary>
        Private Declare Function OpenProcessToken Lib "advapi32.dll" ( _
                ByVal ProcessHandle As IntPtr, _
                ByVal DesiredAccess As Int32, _
                ByRef TokenHandle As Int32) _
            As Int32

        Private Declare Function LookupPrivilegeValue Lib "advapi32.dll" _
            Alias "LookupPrivilegeValueA" ( _
                ByVal lpSystemName As String, _
                ByVal lpName As String, _
                ByRef lpLuid As LUID) _
            As Int32

        Private Declare Function AdjustTokenPrivileges Lib "advapi32.dll" ( _
            ByVal TokenHandle As Int32, _
            ByVal DisableAllPrivileges As Boolean, _
            ByRef NewState As TOKEN_PRIVILEGES, _
            ByVal BufferLength As Int32, _
            ByRef PreviousState As TOKEN_PRIVILEGES, _
            ByRef ReturnLength As Int32) _
        As Int32

        ''' <summary>
        ''' The first two are ORed into the access mask for OpenProcessToken; SE_PRIVILEGE_ENABLED
        ''' is the attribute that turns each looked-up privilege on.
        ''' </summary>
        Private Const TOKEN_ADJUST_PRIVILEGES As Int32 = &H20
        Private Const TOKEN_QUERY As Int32 = &H8
        Private Const SE_PRIVILEGE_ENABLED As Int32 = &H2

#End Region

#Region "Dll Registry Methods"
        ''' <summary>
        ''' Both registry calls use the ANSI entry points and return a Win32 status code, where zero
        ''' means success.
        ''' </summary>
        Private Declare Function RegLoadKey Lib "advapi32.dll" _
        Alias "RegLoadKeyA" _
        (ByVal hKey As IntPtr, _
        ByVal lpSubKey As String, _
        ByVal lpFile As String) As IntPtr


        Private Declare Function RegUnloadKey Lib "advapi32.dll" _
            Alias "RegUnLoadKeyA" _
            (ByVal hKey As IntPtr, _
            ByVal lpSubKey As String) As IntPtr
#End Region

        ' Members
        Private m_computerName As String ' Name of remote PC
        ''' <summary>
        ''' Set only inside LoadRegistryFile and never cleared, so after Create they tell why a
        ''' returned object has no offline data.
        ''' </summary>
        Private m_privilegeError As Boolean = False ' True if lack of privilege
        Private m_pathError As Boolean = False ' True if path error

        Public ReadOnly Property HasPrivilegeError() As Boolean
            Get
                Return m_privilegeError
            End Get
        End Property

        Public ReadOnly Property HasPathError() As Boolean
            Get
                Return m_pathError
            End Get
        End Property

        Public ReadOnly Property ComputerName() As String
            Get
                Return m_computerName
            End Get
        End Property

        Public Property UseOfflinePCName() As Boolean
            Get
                ' True whenever the name that Utils uses differs from the local machine name.
                Return Not Utils.ComputerName = My.Computer.Name
            End Get
            Set(ByVal value As Boolean)
                ' Copies the offline name read in the constructor into Utils, or clears it to go
                ' back to the default.
                If value Then
                    Utils.ComputerName = ComputerName
                Else
                    Utils.ComputerName = ""
                End If
            End Set
        End Property

        ''' <summary>
        ''' Initialize device oblect
        ''' </summary>
        ''' <param name="sysDir">System path</param>
        ''' <remarks></remarks>
        Private Sub New(ByVal sysDir As String)
            ' If the hive fails to load, construction still completes. The name stays Nothing,
            ' registry paths are unchanged, and the cause is reported through HasPathError or
            ' HasPrivilegeError. Any later failure unloads the hive and throws, and Create turns
            ' that into Nothing.
            Dim key As RegistryKey = Nothing
            ' The outer Try makes sure a hive that loaded but could not be read is unloaded before
            ' the exception leaves.
            Try
                ' Load registry file
                If Not LoadRegistryFile(sysDir) Then
                    Exit Sub
                End If

                ' Fetch computer offline name
                key = Registry.LocalMachine.OpenSubKey(My.Settings.OfflineKeyName, False)
                Dim controlSet As String = ""
                Dim nameKey As RegistryKey = Nothing
                ' Takes the first subkey whose name starts with "ControlSet" in enumeration order,
                ' for example ControlSet001 if it comes first.
                For Each subkey As String In key.GetSubKeyNames
                    If subkey.StartsWith("ControlSet") Then
                        controlSet = subkey
                        Exit For
                    End If
                Next

                ' No control set means nothing can be redirected, so the hive is treated as
                ' unusable and the outer Catch unloads it.
                If String.IsNullOrEmpty(controlSet) Then
                    Throw New Exception
                End If


                ' A missing name key or value leaves the name empty instead of aborting the whole
                ' load.
                Try
                    nameKey = Registry.LocalMachine.OpenSubKey(My.Settings.OfflineKeyName & "\" & controlSet & "\Control\ComputerName\ComputerName")
                    m_computerName = CStr(nameKey.GetValue("ComputerName"))
                Catch ex As Exception
                    m_computerName = ""
                Finally
                    If nameKey IsNot Nothing Then nameKey.Close()
                End Try

                ' Change registry paths to remote location
                DeviceManagement.DeviceClassCollection.RegKey = My.Settings.OfflineKeyName & "\" & controlSet & "\Control\Class"

                ' Initialize driver extraction path
                Drivers_Backup.Utils.InitUtils(sysDir)

                ' Only the key handle is closed here; the hive itself stays loaded until Dispose.
                key.Close()
            Catch ex As Exception
                If key IsNot Nothing Then key.Close()
                UnloadRegistryFile()
                Throw New Exception
            End Try

        End Sub

        ''' <summary>
        ''' Callers must first test for Nothing and then check HasPathError and HasPrivilegeError,
        ''' because a failed hive load still returns an object.
        ''' </summary>
        Public Shared Function Create(ByVal sysDir As String) As DeviceBackupOffline
            Try
                Return New DeviceBackupOffline(sysDir)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Enables the restore privilege and then the backup privilege on the current process
        ''' token; registry hive loading needs both.
        ''' </summary>
        Private Function AdjustPrivileges() As Boolean
            Dim hdlProcessHandle As IntPtr
            Dim hdlTokenHandle As Integer
            Dim tmpLuid As LUID
            Dim tkp As TOKEN_PRIVILEGES
            Dim tkpNewButIgnored As TOKEN_PRIVILEGES
            Dim lBufferNeeded As Integer
            Dim lRetVal As Integer

            Try
                hdlProcessHandle = System.Diagnostics.Process.GetCurrentProcess.Handle
                OpenProcessToken(hdlProcessHandle, (TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY), hdlTokenHandle)

                LookupPrivilegeValue("", "SeRestorePrivilege", tmpLuid)

                tkp.PrivilegeCount = 1 ' One privilege to set    
                tkp.TheLuid = tmpLuid
                tkp.Attributes = SE_PRIVILEGE_ENABLED

                ' Enable the privilege
                lRetVal = AdjustTokenPrivileges(hdlTokenHandle, False, tkp, Len(tkpNewButIgnored), tkpNewButIgnored, lBufferNeeded)
                ' A zero result means the first privilege could not be enabled, so the second is
                ' never attempted.
                If lRetVal = 0 Then
                    Return False
                End If

                LookupPrivilegeValue("", "SeBackupPrivilege", tmpLuid)
                tkp.PrivilegeCount = 1  ' One privilege to set    
                tkp.TheLuid = tmpLuid
                tkp.Attributes = SE_PRIVILEGE_ENABLED

                ' Enable the privilege
                lRetVal = AdjustTokenPrivileges(hdlTokenHandle, False, tkp, Len(tkpNewButIgnored), tkpNewButIgnored, lBufferNeeded)
                If lRetVal = 0 Then
                    Return False
                End If

                LookupPrivilegeValue("", "SeBackupPrivilege", tmpLuid)

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Looks for the hive file as sysPath combined with OfflineRegistryPath, then with ".dat"
        ''' appended; if both are missing it sets the path error.
        ''' </summary>
        Private Function LoadRegistryFile(ByVal sysPath As String) As Boolean
            Try
                ' Check registry file existance
                Dim regFile As String = Path.Combine(sysPath, My.Settings.OfflineRegistryPath)
                If Not File.Exists(regFile) Then
                    regFile = Path.Combine(sysPath, My.Settings.OfflineRegistryPath & ".dat")
                    If Not File.Exists(regFile) Then
                        m_pathError = True
                        Return False
                    End If
                End If

                ' Fetch privileges needed
                If Not AdjustPrivileges() Then
                    ' A privilege setup failure returns False without setting either error flag.
                    Return False
                End If

                ' If exists, unload offline path
                UnloadRegistryFile()

                ' Load reg file
                Dim lRetVal As IntPtr
                ' RegistryHive.LocalMachine is the predefined HKEY_LOCAL_MACHINE handle, so the
                ' hive appears under HKLM\OfflineKeyName. That is why the constructor reads it
                ' through Registry.LocalMachine. The unload just before clears a hive left under
                ' that name, because loading fails when the name is already in use.
                lRetVal = RegLoadKey(New IntPtr(RegistryHive.LocalMachine), My.Settings.OfflineKeyName, regFile)

                ' Check error
                If lRetVal <> IntPtr.Zero Then
                    ' A return of 1314 is recorded as a privilege error; any other nonzero code is
                    ' recorded as a path error.
                    If lRetVal = New IntPtr(1314) Then
                        m_privilegeError = True
                        Return lRetVal = IntPtr.Zero
                    Else
                        m_pathError = True
                    End If
                End If

                ' True only when RegLoadKey returned zero.
                Return lRetVal = IntPtr.Zero
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Called before every load, on constructor failure and in Dispose; the result is ignored
        ''' each time, so unloading a name that is not loaded is harmless here.
        ''' </summary>
        Private Function UnloadRegistryFile() As Boolean
            Try
                Dim lRetVal As IntPtr
                lRetVal = RegUnloadKey(New IntPtr(RegistryHive.LocalMachine), My.Settings.OfflineKeyName & vbNullChar)

                Return lRetVal = IntPtr.Zero
            Catch ex As Exception
                Return False
            End Try
        End Function

#Region "IDisposable Support"
        ''' <summary>
        ''' Keeps repeated Dispose calls from unloading again and resetting the shared paths a
        ''' second time.
        ''' </summary>
        Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                UnloadRegistryFile()
                ' Puts the shared device class key back on the live system's setting, undoing the
                ' constructor's redirect.
                DeviceManagement.DeviceClassCollection.RegKey = My.Settings.MainRegKey
                Utils.InitUtils("")
                Utils.ComputerName = ""
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

    End Class
End Namespace
