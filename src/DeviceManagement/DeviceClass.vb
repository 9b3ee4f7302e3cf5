Imports Microsoft.Win32

Namespace DeviceManagement
''' <summary>
''' Represents a device class: a GUID key under DeviceClassCollection.RegKey and its drivers.
''' </summary>
<Serializable()> _
Public Class DeviceClass
    Implements IDisposable

    Private dcl_Guid As Guid
    Private dcl_Name As String = ""
    Private dcl_Desc As String = ""
    Private dcl_Devices As New List(Of Device)

    ''' <summary>Gets the class GUID, the name of its key.</summary>
    Public ReadOnly Property ClassGuid() As Guid
        Get
            Return dcl_Guid
        End Get
    End Property

    ''' <summary>Gets the class name (the key's Class value).</summary>
    Public ReadOnly Property ClassName() As String
        Get
            Return dcl_Name
        End Get
    End Property

    ''' <summary>Gets the class description (the key's default value), or its name.</summary>
    Public ReadOnly Property ClassDescription() As String
        Get
            Return dcl_Desc
        End Get
    End Property

    ''' <summary>Gets a value that tells that the class key exists and has a Class value.</summary>
    Public ReadOnly Property IsValidClass() As Boolean
        Get
            Return dcl_Name <> ""
        End Get
    End Property

    ''' <summary>Gets the devices of the class, one per driver subkey.</summary>
    Public ReadOnly Property Devices() As List(Of Device)
        Get
            Return dcl_Devices
        End Get
    End Property

    ' Use Create().
    Private Sub New(ByVal g As Guid)
        dcl_Guid = g
    End Sub

    ''' <summary>
    ''' Reads the class key {g}; a missing key gives an invalid class, never Nothing.
    ''' </summary>
    Public Shared Function Create(ByVal g As Guid) As DeviceClass
        Dim retVal As New DeviceClass(g)
        Dim cKey As RegistryKey = Nothing
        Try
            cKey = Registry.LocalMachine.OpenSubKey(DeviceClassCollection.RegKey & "\" & g.ToString("B"), False)
            retVal.dcl_Name = CStr(cKey.GetValue("Class", ""))
            retVal.dcl_Desc = CStr(cKey.GetValue("", ""))
            If retVal.dcl_Desc = "" Then retVal.dcl_Desc = retVal.dcl_Name

            ' Driver subkeys are named 0000, 0001, ...
            For Each subK As String In cKey.GetSubKeyNames
                If Not System.Text.RegularExpressions.Regex.IsMatch(subK, "^[0-9]{4}$") Then Continue For
                Dim d As Device = Device.Create(retVal, cKey, subK)
                If d IsNot Nothing Then retVal.dcl_Devices.Add(d)
            Next
        Catch ex As Exception
            ' A missing key leaves the class invalid.
        Finally
            If cKey IsNot Nothing Then cKey.Close()
        End Try
        Return retVal
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each d As Device In dcl_Devices
            d.Dispose()
        Next
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
