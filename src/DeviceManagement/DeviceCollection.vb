' Holds a flat list of valid devices gathered from a DeviceClassCollection. Create(statusDlg)
' scans the registry into classes and then into devices. SetDevicesProperties writes a named
' ExtendedInfo value to each device according to a DeviceFilter, and the property-based Create
' then selects devices by that value, so the two are used in that order. A collection built from
' classes remembers them, and disposing it disposes that class collection rather than the devices
' one by one.
Imports System.ComponentModel

Namespace DeviceManagement
<Serializable()> _
Public Class DeviceCollection
    Inherits List(Of Device)
    Implements IDisposable

    Private dc_classCollection As DeviceClassCollection

    ''' <summary>
    ''' Skips Nothing entries and invalid devices. An empty list yields 0.
    ''' </summary>
    Public ReadOnly Property TotalDeviceFilesSize() As Long
        Get
            Dim retVal As Long = 0
            For Each d As Device In Me
                If d IsNot Nothing AndAlso d.IsValid Then retVal += d.TotalFilesSize
            Next

            Return retVal
        End Get
    End Property

    Public ReadOnly Property InternalClassCollection() As DeviceClassCollection
        Get
            Return dc_classCollection
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns how many devices received the value. Nothing is changed and 0 is returned unless
    ''' trueValue and falseValue have exactly the same runtime type and it equals valueType. A
    ''' Nothing argument fails in GetType.
    ''' </summary>
    Public Function SetDevicesProperties(filter As Drivers_Backup.DeviceManagement.DeviceFilter, propName As String, valueType As System.Type, trueValue As Object, falseValue As Object) As Integer
        Dim retVal As Integer = 0
        If trueValue.GetType IsNot falseValue.GetType Then Return retVal
        If trueValue.GetType IsNot valueType Then Return retVal

        ' With no filter, every device gets falseValue, so the count equals Count.
        If filter Is Nothing Then
            For Each d As Device In Me
                If Not d.ExtendedInfo.ContainsKey(propName) Then
                    d.ExtendedInfo.Add(propName, falseValue)
                    retVal += 1
                    Continue For
                End If

                d.ExtendedInfo(propName) = falseValue
                retVal += 1
            Next
        Else
            ' With a filter, only matching devices are counted, though non-matching ones are still
            ' set to falseValue. For example, with 5 devices and 2 matches, the method returns 2.
            For Each d As Device In Me
                If Not d.ExtendedInfo.ContainsKey(propName) Then d.ExtendedInfo.Add(propName, Nothing)

                If filter.Match(d) Then
                    d.ExtendedInfo(propName) = trueValue
                    retVal += 1
                Else
                    d.ExtendedInfo(propName) = falseValue
                End If
            Next
        End If

        Return retVal
    End Function



    ''' <summary>
    ''' progress counts only valid classes and is reported before that class's devices are added.
    ''' With 3 valid classes, the handler sees 0, 1 and 2 against a total of dcl.Count, which is 3.
    ''' </summary>
    Private Sub New(dcl As DeviceClassCollection, statusDlg As DeviceScanningHandler)
        Dim progress As Integer
        dc_classCollection = dcl
        For Each dc As DeviceClass In dcl.Values
            If dc.IsValidClass Then
                If statusDlg IsNot Nothing Then statusDlg.Invoke(Me, dc, progress, dcl.Count)
                For Each d As Device In dc.Devices
                    If d.IsValid = True Then Me.Add(d)
                Next

                progress += 1
            End If
        Next
    End Sub

    Public Shared Function Create(devList As Drivers_Backup.DeviceManagement.DeviceCollection, propName As String, value As Object) As Drivers_Backup.DeviceManagement.DeviceCollection
        Dim retVal As New Drivers_Backup.DeviceManagement.DeviceCollection
        Try
            For Each d As Device In devList
                If d Is Nothing Then
                    Continue For
                ElseIf d.ExtendedInfo.ContainsKey(propName) AndAlso d.ExtendedInfo(propName).Equals(value) AndAlso d.IsValid = True Then
                    ' The result has no class collection, so disposing it disposes these devices
                    ' directly, even though devList still lists them.
                    retVal.Add(d)
                End If
            Next
            Return retVal
        Catch ex As Exception
            Return retVal
        End Try
    End Function

    Public Shared Function Create(dcl As Drivers_Backup.DeviceManagement.DeviceClassCollection, statusDlg As DeviceScanningHandler) As DeviceCollection
        ' A Nothing class collection gives an empty list that owns nothing.
        If dcl Is Nothing Then Return New DeviceCollection
        Return New DeviceCollection(dcl, statusDlg)
    End Function

    Public Shared Function Create(statusDlg As DeviceScanningHandler) As DeviceCollection
        Dim dcl As DeviceClassCollection = DeviceClassCollection.Create()
        Return DeviceCollection.Create(dcl, statusDlg)
    End Function

    Private Sub Close()
        If dc_classCollection Is Nothing Then
            For Each d As Device In Me
                d.Dispose()
            Next
        Else
            dc_classCollection.Dispose()
        End If
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Close runs only on the first explicit Dispose. Later calls do nothing because
        ' disposedValue is set below.
        If Not Me.disposedValue Then
            If disposing Then
                Me.Close()
            End If
        End If
        Me.disposedValue = True

    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
