Imports System.ComponentModel
Imports Drivers_Backup.DeviceManagement

Namespace DeviceBackupRestore
    ''' <summary>
    ''' Arguments that provides infromation about current file
    ''' </summary>
    ''' <remarks></remarks>
    Public Class FileEventArgs
        Inherits EventArgs

        ' Members
        Private m_fileName As String ' Name of file
        Private m_errors As Boolean ' True if file error
        Private m_size As Long ' Size of file

        ''' <summary>
        ''' Return file size in bytes
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Size() As Long
            Get
                Return m_size
            End Get
        End Property

        ''' <summary>
        ''' Returns the name of current file
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FileName() As String
            Get
                Return m_fileName
            End Get
        End Property

        ''' <summary>
        ''' Returns true if current file has errors
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Errors() As Boolean
            Get
                Return m_errors
            End Get
        End Property

        ''' <summary>
        ''' Construct a file arguments information
        ''' </summary>
        ''' <param name="fName">File name</param>
        ''' <param name="errs">True if file has errors</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal fName As String, ByVal errs As Boolean, Optional ByVal size As Long = 0)
            m_fileName = fName
            m_errors = errs
            ' Size defaults to 0 when the caller omits it, so 0 can mean "not given" as well as an
            ' empty file.
            m_size = size
        End Sub
    End Class

    ''' <summary>
    ''' Arguments that provides information about current device
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DeviceEventArgs
        Inherits CancelEventArgs

        ' Members
        Private m_device As Device ' Current device
        Private m_completed As Boolean ' If true, current device has completed
        Private m_filecopied As Integer ' Number of files copied
        Private m_haserrors As Boolean ' If true, current device has errors
        Private m_data As Dictionary(Of String, Object)

        ''' <summary>
        ''' Handlers can use this to pass extra values back to whoever raised the event. Cancel
        ''' comes from CancelEventArgs and starts False.
        ''' </summary>
        Public Property Data() As Dictionary(Of String, Object)
            Get
                Return m_data
            End Get
            Set(ByVal value As Dictionary(Of String, Object))
                m_data = value
            End Set
        End Property

        ''' <summary>
        ''' Returns true if current device has errors
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasErrors() As Boolean
            Get
                Return m_haserrors
            End Get
        End Property

        ''' <summary>
        ''' Returns number of files copied for the device
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FilesCopied() As Integer
            Get
                Return m_filecopied
            End Get
        End Property

        ''' <summary>
        ''' Returns current device
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Source() As Device
            Get
                Return m_device
            End Get
        End Property

        ''' <summary>
        ''' Returns true if current device has completed operations
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Completed() As Boolean
            Get
                Return m_completed
            End Get
        End Property

        ''' <summary>
        ''' Construct a device arguments information
        ''' </summary>
        ''' <param name="dev">Current device</param>
        ''' <param name="completed">If true, current device has completed</param>
        ''' <param name="fCopied">Number of files copied</param>
        ''' <param name="hasErrors">If true, current device has errors</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal dev As Device, ByVal completed As Boolean, ByVal fCopied As Integer, ByVal hasErrors As Boolean)
            ' Every instance starts with an empty dictionary, so handlers can add entries without
            ' checking for Nothing. The Data setter can still replace it, even with Nothing.
            m_data = New Dictionary(Of String, Object)
            m_device = dev
            m_completed = completed
            m_filecopied = fCopied
            m_haserrors = hasErrors
        End Sub
    End Class

    ''' <summary>
    ''' Arguments that provides information about current exception
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ExceptionEventArgs
        Inherits Exception

        ' Members
        Private m_code As BackupRestoreErrorCodes ' Error code
        ''' <summary>
        ''' Inherits Exception rather than EventArgs, so this Cancel is its own field and not
        ''' CancelEventArgs.Cancel. Unless a handler sets it, the operation is not cancelled.
        ''' </summary>
        Private m_cancel As Boolean = False ' If true, will cancel operation

        Public Property Cancel() As Boolean
            Get
                Return m_cancel
            End Get
            Set(ByVal value As Boolean)
                m_cancel = value
            End Set
        End Property

        ''' <summary>
        ''' Error code
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Code() As BackupRestoreErrorCodes
            Get
                Return m_code
            End Get
        End Property

        ''' <summary>
        ''' Construct an error arguments information
        ''' </summary>
        ''' <param name="code">Error code</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal code As BackupRestoreErrorCodes)
            ' Only the code is stored. Message stays at the base Exception default, so consumers
            ' should read Code.
            m_code = code
        End Sub
    End Class

    ''' <summary>
    ''' Arguments that provides information about backup/restore opeation
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OperationEventArgs
        Inherits EventArgs

        ' Members
        Private m_completed As Boolean ' If true, operations has completed
        Private m_totalDevices As Integer ' Number of devices to backup/restore
        Private m_path As String ' Path of backup/restore

        ''' <summary>
        ''' Returns or sets path for backup and restore operations
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property OperationPath() As String
            Get
                Return m_path
            End Get
            Set(ByVal value As String)
                ' Any holder of the instance can replace the path after construction.
                m_path = value
            End Set
        End Property

        ''' <summary>
        ''' Returns true if operations has completed
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Completed() As Boolean
            Get
                Return m_completed
            End Get
        End Property

        ''' <summary>
        ''' Returns number of devices to backup/restore
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TotalDevices() As Integer
            Get
                Return m_totalDevices
            End Get
        End Property

        ''' <summary>
        ''' Construct an operation information
        ''' </summary>
        ''' <param name="totalDev">Number of devices to backup/restore</param>
        ''' <param name="completed">If true, operations completed</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal totalDev As Integer, ByVal completed As Boolean)
            ' This overload leaves OperationPath as Nothing until a caller sets it.
            m_completed = completed
            m_totalDevices = totalDev
        End Sub

        ''' <summary>
        ''' Construct an operation information
        ''' </summary>
        ''' <param name="totalDev">Number of devices to backup/restore</param>
        ''' <param name="completed">If true, operations completed</param>
        ''' <param name="path">Path of backup/restore</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal totalDev As Integer, ByVal completed As Boolean, ByVal path As String)
            m_completed = completed
            m_totalDevices = totalDev
            m_path = path
        End Sub
    End Class
End Namespace
