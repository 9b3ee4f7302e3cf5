Namespace DeviceBackupRestore
    ''' <summary>
    ''' Error codes that are passed to the ExceptionEventArgs class
    ''' </summary>
    Public Enum BackupRestoreErrorCodes
        ''' <summary>
        ''' Members are numbered implicitly from 0 in declaration order, so BRE_Generic is 0 and is
        ''' also the value of any unset field. Inserting or reordering members renumbers every later
        ''' code and breaks any stored or compared numeric value.
        ''' </summary>
        BRE_Generic ''' <summary>Generic error.</summary>
        BRE_InvalidDevice ''' <summary>A device used for backup or restore isn't valid anymore.</summary>
        BRE_UnformattablePath '''  <summary>A file name or directory which needs to be handled contains one or more invalid characters!</summary>
        BRE_NoDevices ''' <summary>No device was supplied.</summary>
        BRE_FileOverwiting '''  <summary>A file is being overwritten.</summary>
        BRE_LackOfSpace ''' <summary>No space left to this operation.</summary>
        BRE_CantReadWriteBkInfo ''' <summary>The "backup info" files can't be read or written correctly. Sometimes, this error code could be returned when a device is disconnected during a backup operation.</summary>
        BRE_FileIOError ''' <summary>Rised when a file operation fails.</summary>
        BRE_OpCanceled ''' <summary>The operation is canceled by the backup/restore handler.</summary>
        BRE_OemInfExist ''' <summary>The OEM inf that is going to be restored is already present on the system.</summary>
        BRE_OemInfAlreadyUsed ''' <summary>A system's OEM inf is already be used by another one that is going to be restored.</summary>
        BRE_MissingInfFile ''' <summary>An inf file is missing in a device's folder.</summary>
        BRE_CantUpdateInfo ''' <summary>Can't update information.</summary>
        BRE_ForceUpdate ''' <summary>Warns the user that a device is not compatible and its driver is going to be updated.</summary>
        ''' <summary>
        ''' Add new codes after this one so the numbers of existing codes stay unchanged.
        ''' </summary>
        BRE_CantForceUpdating ''' <summary>Can't force driver updating.</summary>
    End Enum
End Namespace
