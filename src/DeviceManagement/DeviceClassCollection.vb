' Builds a dictionary of device classes, keyed by class name, from the GUID-named subkeys of the
' HKLM registry path held in the shared RegKey, so RegKey must be set before Create is called.
' Each subkey name is parsed to a Guid and handed to DeviceClass.Create. Classes that are invalid
' or duplicates are disposed at once. The collection keeps the rest and disposes them in Close or
' Dispose.
Imports Microsoft.Win32
Imports System.Text.RegularExpressions

Namespace DeviceManagement
<Serializable()> _
Public Class DeviceClassCollection
    Inherits Dictionary(Of String, DeviceClass)
    Implements IDisposable

    <NonSerialized()> _
    Private Shared mnRegKey As String

    Public Shared Property RegKey() As String
        Get
            Return mnRegKey
        End Get
        Set(ByVal value As String)
            mnRegKey = value
        End Set
    End Property

    Public Shared Function Create() As DeviceClassCollection
        Dim retVal As New DeviceClassCollection
        Dim nKey As RegistryKey = Nothing
        ' Accepts either 32 plain hex digits or the dashed 8-4-4-4-12 form. The pattern is not
        ' anchored, so it only tests for such a run somewhere in the subkey name.
        Dim rgx As New Regex("([0-9A-Fa-f]{32}|[0-9A-Fa-f]{8}-([0-9A-Fa-f]{4}-){3}[0-9A-Fa-f]{12})")

        Try
            ' Opened read-only. If the path does not exist, nKey is Nothing, the loop throws, and
            ' the Catch returns an empty collection.
            nKey = Registry.LocalMachine.OpenSubKey(RegKey, False)

            For Each subK As String In nKey.GetSubKeyNames
                If Not rgx.IsMatch(subK) Then Continue For
                Dim g As New System.Guid(subK)


                Dim c As DeviceClass = DeviceClass.Create(g)
                If c.IsValidClass = True Then
                    ' The first class with a given name wins; later ones with the same name are
                    ' disposed.
                    If Not retVal.ContainsKey(c.ClassName) Then retVal.Add(c.ClassName, c) Else c.Dispose()
                Else
                    c.Dispose()
                End If

            Next

            Return retVal
        Catch ex As Exception
            ' Any failure, including a name the Guid constructor rejects, returns the classes
            ' gathered so far.
            Return retVal
        Finally
            If nKey IsNot Nothing Then nKey.Close()
        End Try
    End Function

    Public Sub Close()
        For Each c As DeviceClass In Values
            c.Dispose()
        Next
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Close()
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
