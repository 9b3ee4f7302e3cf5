Imports System.ComponentModel
Imports Drivers_Backup.DeviceManagement
Imports Drivers_Backup.DeviceBackupRestore

Namespace DeviceBackupRestore
    ''' <summary>
    ''' Represents the method that will handle the events related to the backup/restore operations
    ''' </summary>
    Public Delegate Sub BRFileProcessingHandler(ByVal sender As Object, ByVal e As FileEventArgs)

    ''' <summary>
    ''' Represents the method that will handle the events related to the devices processed by a backup/restore operation
    ''' </summary>
    Public Delegate Sub BRDeviceProcessingHandler(ByVal sender As Object, ByVal e As DeviceEventArgs)

    ''' <summary>
    ''' Represents the method that will handle the events related to the start or the end of a backup/restore operation
    ''' </summary>
    Public Delegate Sub BRBeginEndHandler(ByVal sender As Object, ByVal e As OperationEventArgs)

    ''' <summary>
    ''' Represents the method that will handle the events related to the requirement of confirm a situation during a backup/restore operation
    ''' </summary>
    Public Delegate Sub BRConfirmOperationHandler(ByVal sender As Object, ByVal e As CancelEventArgs)

    ''' <summary>
    ''' Represents the method that will handle the events related to the exceptions of a backup/restore operation
    ''' </summary>
    Public Delegate Sub BRExceptionHandler(ByVal sender As Object, ByVal e As ExceptionEventArgs)

    ''' <summary>
    ''' Represents an interface for a FileManager
    ''' </summary>
    Public Interface BRFileManager

        ''' <summary>
        ''' Whether an existing destination is replaced depends on how each implementation honours
        ''' the overwrite flag. FileExists lets a caller test the destination before copying.
        ''' </summary>
        Sub Copy(ByVal source As String, ByVal dest As String, ByVal overwrite As Boolean)

        Function FileExists(ByVal fileName As String) As Boolean

        Function DirectoryExists(ByVal dirName As String) As Boolean

        Sub CreateDirectory(ByVal dirName As String)

        ''' <summary>
        ''' This takes no path, so each implementation decides which location the figure refers to.
        ''' The Long result allows sizes beyond the Integer range.
        ''' </summary>
        Function AvailableSpace() As Long

    End Interface
End Namespace
