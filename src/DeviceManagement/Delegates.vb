Imports Drivers_Backup.DeviceManagement

Namespace DeviceManagement
    ''' <summary>
    ''' Represents a method that will handle the activities of a DeviceScanner object
    ''' </summary>
    Public Delegate Sub DeviceScanningHandler(ByVal sender As Object,
                                          ByVal currClass As DeviceClass, ByVal currClassN As Integer,
                                          ByVal totalClasses As Integer)
End Namespace
