Namespace DeviceManagement
    ''' <summary>
    ''' Specifies whether a device's driver is eligible of backup.
    ''' </summary>
    Public Enum DevicePortability
        ''' <summary>The device's driver doesn't dispose of backup or restore handler.</summary>
        DCmp_None
        ''' <summary>The device's driver only can be backed up, but it cannot be restored.</summary>
        DCmp_Partial
        ''' <summary>The device's driver is suitable of backup and restore handlers.</summary>
        DCmp_Full
    End Enum
End Namespace
