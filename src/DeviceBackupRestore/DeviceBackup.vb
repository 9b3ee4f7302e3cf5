Imports System.Text
Imports System.Threading
Imports Drivers_Backup.DeviceManagement
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace DeviceBackupRestore
    ''' <summary>
    ''' Represents an hardware device's backup operation.
    ''' </summary>
    Public Class DeviceBackup
        'Declaration of private field
        Private bk_Path As String
        Private bk_PathFormat As String
        Private bk_DevicePathFormat As String
        Private bk_DateFormat As String
        Private bk_Desc As String
        Private bk_devCollection As DeviceCollection
        Private bk_BackupInfoFile As String
        Private bk_Overwrite As Boolean = False
        Private bk_fileMan As BRFileManager = Nothing
        Private Delegate Function InvokeBackup() As Boolean

        'Declaration of public event
        Public Event BackupStarted As BRBeginEndHandler
        Public Event BackupEnded As BRBeginEndHandler
        Public Event BackupBeginDevice As BRDeviceProcessingHandler
        Public Event BackupEndDevice As BRDeviceProcessingHandler
        Public Event BackupFile As BRFileProcessingHandler
        Public Event BackupError As BRExceptionHandler
        Public Event BackupDeviceError As BRExceptionHandler

        ' ** Declaration used to get the current backup operation thread, and break the copy operation if desired
        Private syncObj As New Object()
        Private cancelBackup As Boolean
        Private currThread As Threading.Thread

        Public Property FileManager() As BRFileManager
            Get
                Return Me.bk_fileMan
            End Get
            Set(ByVal value As BRFileManager)
                Me.bk_fileMan = value
            End Set
        End Property

        Public Property BackupCanceled() As Boolean
            Get
                Try
                    ' Locking here makes a cancel request set on one thread visible to the backup
                    ' thread. The Return inside the Try still runs the Finally, so the lock is
                    ' always released.
                    Monitor.Enter(Me.syncObj)
                    Return Me.cancelBackup
                Catch ex As Exception

                Finally
                    Monitor.Exit(Me.syncObj)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Try
                    Monitor.Enter(Me.syncObj)
                    Me.cancelBackup = value
                Catch ex As Exception

                Finally
                    Monitor.Exit(Me.syncObj)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' get or set the string used to describe the backup.
        ''' </summary>
        Public Property Description() As String
            Get
                Return bk_Desc
            End Get
            Set(ByVal value As String)
                bk_Desc = value
            End Set
        End Property

        ''' <summary>
        ''' Flag that indicate if the file operation will overwrite already exsisting files.
        ''' </summary>
        Public Property CanOverwrite() As Boolean
            Get
                Return bk_Overwrite
            End Get
            Set(ByVal value As Boolean)
                bk_Overwrite = value
            End Set
        End Property

        ''' <summary>
        ''' get or set the filename used to store backup descriptive information.
        ''' </summary>
        Public Property BackupInfoFile() As String
            Get
                Return bk_BackupInfoFile
            End Get
            Set(ByVal value As String)
                ' Placeholders are expanded once, at assignment, so %NOW% holds the date of this
                ' call rather than the date the backup runs.
                bk_BackupInfoFile = FormatBackupPath(value)
            End Set
        End Property

        ''' <summary>
        ''' get or set the format string used to create the backup path of each backuped device.
        ''' </summary>
        Public Property DevicePathFormat() As String
            Get
                Return bk_DevicePathFormat
            End Get
            Set(ByVal value As String)
                ' An empty value falls back to the settings default, so this property never holds
                ' an empty string after it has been set.
                If String.IsNullOrEmpty(value) Then
                    bk_DevicePathFormat = My.Settings.StdDevicePathFormat
                Else
                    bk_DevicePathFormat = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' get or set the format string used to create the backup directory.
        ''' </summary>
        Public Property BackupPathFormat() As String
            Get
                Return bk_PathFormat
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    bk_PathFormat = My.Settings.StdBackupPathFormat
                Else
                    bk_PathFormat = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Get or Set the path where files will be written
        ''' </summary>
        Public Property BackupPath() As String
            Get
                Return bk_Path
            End Get
            Set(ByVal value As String)
                ' Environment variables are expanded only when the path is set through this
                ' property.
                bk_Path = System.Environment.ExpandEnvironmentVariables(value)
            End Set
        End Property

        ''' <summary>
        ''' Get or Set the format of the current date that will be used to store this backup operation
        ''' </summary>
        Public Property BackupDateFormat() As String
            Get
                Return bk_DateFormat
            End Get
            Set(ByVal value As String)
                bk_DateFormat = value
            End Set
        End Property

        ''' <summary>
        ''' Create an instance of DeviceBackup class
        ''' </summary>
        ''' <param name="devs">DeviceCollection instance that store the info on device</param>
        ''' <param name="path">Path on where backup will be done</param>
        ''' <param name="dateFmt">Format used to represent the current date</param>
        Public Sub New(ByVal devs As DeviceCollection, ByVal path As String, ByVal dateFmt As String)
            bk_devCollection = devs
            ' This assigns the field directly, so environment variables in the constructor
            ' argument are not expanded, unlike when BackupPath is set.
            bk_Path = path
            If String.IsNullOrEmpty(dateFmt) Then
                BackupDateFormat = My.Settings.DateTimePattern
            Else
                BackupDateFormat = dateFmt
            End If
            BackupInfoFile = My.Settings.StdBackupInfoFile
        End Sub

        ''' <summary>
        ''' Format a given string to become a valid path for file operations.
        ''' </summary>
        Private Function FormatBackupPath(ByVal sFormat As String) As String
            Dim finalString As StringBuilder
            Try
                finalString = New StringBuilder(sFormat)
                'apply string substitutions
                finalString.Replace("%COMPUTERNAME%", Utils.PathStringFilter(Utils.ComputerName))
                ' "/" is a path separator, so a pattern such as "dd/MM/yyyy" would otherwise
                ' create nested folders. With the replacement it yields one day-month-year folder
                ' name joined by dashes.
                finalString.Replace("%NOW%", Utils.PathStringFilter(DateTime.Today.ToString(Me.BackupDateFormat).Replace("/", "-")))

                Return finalString.ToString()
            Catch ex As Exception
                ' Any failure gives an empty string, and callers treat that as a path that cannot
                ' be formatted.
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Format a given string to become a valid path for file operations, using info on device
        ''' </summary>
        Private Function FormatDevicePath(ByVal sFormat As String, ByVal currDev As Device) As String
            Dim finalString As StringBuilder
            Try
                finalString = New StringBuilder(sFormat)
                'apply string substitutions
                If currDev Is Nothing OrElse Not currDev.IsValid Then
                    Return String.Empty
                Else
                    With currDev
                        finalString.Replace("%DEVNAME%", Utils.PathStringFilter(currDev.UnivoqueDescription))
                        ' Class placeholders are replaced only for a valid class. Otherwise they
                        ' stay in the path as literal text.
                        If Not .ClassInfo Is Nothing AndAlso .ClassInfo.IsValidClass Then
                            finalString.Replace("%CLASSNAME%", Utils.PathStringFilter(currDev.ClassInfo.ClassDescription))
                            ' The "B" format writes the GUID inside braces before it is filtered.
                            finalString.Replace("%CLASSGUID%", Utils.PathStringFilter(currDev.ClassInfo.ClassGuid.ToString("B")))
                        End If
                        finalString.Replace("%PROVIDERNAME%", Utils.PathStringFilter(currDev.ProviderName))
                    End With
                End If
                ' Device placeholders are replaced first, then the computer name and date, so a
                ' device format can also use %NOW% and %COMPUTERNAME%.
                Return Me.FormatBackupPath(finalString.ToString())
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' True means only that the thread started. The backup's outcome is reported through the
        ''' events, which are raised on that thread, so Windows Forms handlers must marshal to the
        ''' UI thread.
        ''' </summary>
        Public Function AsyncBackup() As Boolean
            Try
                'create new thread, setting backup function as main thread entry point
                currThread = New Threading.Thread(AddressOf Me.Backup)
                currThread.Name = "DRVBackup thread"
                'start the backup thread
                currThread.Start()
                Return True
            Catch ex As Exception
                'return false if an error occurred
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Perform real backup of device's files
        ''' </summary>
        Public Sub Backup()
            Dim processedDev As Integer
            Try
                ' The flag is cleared at the start, so a cancel request made before Backup begins
                ' is discarded.
                Me.BackupCanceled = False
                ' This returns before BackupStarted, but the outer Finally still raises
                ' BackupEnded, with zero devices.
                If Me.bk_fileMan Is Nothing Then Exit Sub
                RaiseEvent BackupStarted(Me, New OperationEventArgs(bk_devCollection.Count, False, BackupPath))

                'First of all, check for available space
                If Me.bk_fileMan.AvailableSpace() < bk_devCollection.TotalDeviceFilesSize Then
                    RaiseEvent BackupError(Me, New ExceptionEventArgs(BackupRestoreErrorCodes.BRE_LackOfSpace))
                    Exit Sub
                End If

                'parse the backup path
                Dim bkDir As String = Path.Combine(BackupPath, FormatBackupPath(BackupPathFormat))

                'process each item in device collection
                For Each currDev As Device In bk_devCollection
                    ' Cancellation is checked only between devices. A device already being copied
                    ' finishes first. Exiting here skips writing the info file.
                    If Me.BackupCanceled Then
                        RaiseEvent BackupError(Me, New ExceptionEventArgs(BackupRestoreErrorCodes.BRE_OpCanceled))
                        Exit Sub
                    End If

                    'reset counters
                    Dim processedFile As Integer = 0
                    Dim isDevError As Boolean = False
                    Try
                        'raise event with number of files to be processed
                        RaiseEvent BackupBeginDevice(Me, New DeviceEventArgs(currDev, False, 0, False))

                        If Not currDev Is Nothing AndAlso currDev.IsValid Then
                            'parse the device path
                            Dim devDir As String = FormatDevicePath(DevicePathFormat, currDev)
                            'parse full backup dir
                            Dim curBkDir As String = Path.Combine(bkDir, devDir)

                            'setup extended info
                            If Not currDev.ExtendedInfo.ContainsKey("Backuped") Then
                                currDev.ExtendedInfo.Add("Backuped", False)
                            End If
                            If Not currDev.ExtendedInfo.ContainsKey("BackupPath") Then
                                currDev.ExtendedInfo.Add("BackupPath", String.Empty)
                            End If
                            ' Both keys are reset on every run, so a device is not left marked as
                            ' backed up from an earlier run when this run fails.
                            currDev.ExtendedInfo("Backuped") = False
                            currDev.ExtendedInfo("BackupPath") = String.Empty

                            If Not String.IsNullOrEmpty(devDir) Then
                                'create the backup directory if doesn't exists
                                If Not Me.FileManager.DirectoryExists(curBkDir) Then
                                    Me.FileManager.CreateDirectory(curBkDir)
                                End If
                                'process each file in device file collection
                                For Each currDrvFile As DeviceFile In currDev.DriverFiles
                                    'copy file to backup directory
                                    If Me.FileManager.FileExists(Path.Combine(curBkDir, currDrvFile.OriginalFileName)) And Not Me.CanOverwrite Then
                                        'can't overwrite, process an exception
                                        Dim evtArgs As New ExceptionEventArgs(BackupRestoreErrorCodes.BRE_FileOverwiting)
                                        ' A file that would be overwritten is skipped, but the
                                        ' device's remaining files are still copied.
                                        evtArgs.Data.Add("Filename", Path.Combine(curBkDir, currDrvFile.OriginalFileName))
                                        'notify if an error does break the device-copy-operation
                                        RaiseEvent BackupDeviceError(currDev, evtArgs)
                                        ' The device is still marked Backuped once its loop ends.
                                        ' Skipped files show only through isDevError in
                                        ' BackupEndDevice.
                                        isDevError = True

                                    Else
                                        'copy file to destination
                                        Me.FileManager.Copy(currDrvFile.FullName, Path.Combine(curBkDir, currDrvFile.OriginalFileName), CanOverwrite)
                                        ' When the current name differs from the original, the
                                        ' file is stored under both names.
                                        If currDrvFile.OriginalFileName <> currDrvFile.Name Then
                                            Me.FileManager.Copy(currDrvFile.FullName, Path.Combine(curBkDir, currDrvFile.Name), CanOverwrite)
                                        End If
                                        ' This counts a file once, even when it was copied under
                                        ' two names.
                                        processedFile += 1
                                        'process file is done, raise the event
                                        RaiseEvent BackupFile(currDev, New FileEventArgs(currDrvFile.Name, False, currDrvFile.Size))
                                    End If
                                Next
                                'device is done, stores operation's outcome in device extended info
                                currDev.ExtendedInfo("Backuped") = True
                                ' The stored path leaves out BackupPath, so it points to the
                                ' device folder relative to the backup root.
                                currDev.ExtendedInfo("BackupPath") = Path.Combine(FormatBackupPath(BackupPathFormat), devDir)

                            Else
                                'can't process this device, raise an exception
                                RaiseEvent BackupDeviceError(Nothing, New ExceptionEventArgs(BackupRestoreErrorCodes.BRE_UnformattablePath))
                                isDevError = True
                            End If
                        Else
                            'can't process this device, raise an exception
                            RaiseEvent BackupDeviceError(Nothing, New ExceptionEventArgs(BackupRestoreErrorCodes.BRE_InvalidDevice))
                            isDevError = True
                        End If
                    Catch ex As Exception
                        'in the copy operation, any error will not halt
                        Dim currEx As New ExceptionEventArgs(BackupRestoreErrorCodes.BRE_FileIOError)
                        ' Any error is handled per device. The loop moves on to the next device,
                        ' and this device keeps Backuped = False.
                        currEx.Data.Add("Msg", ex.Message)
                        RaiseEvent BackupDeviceError(Nothing, currEx)
                        isDevError = True
                    Finally
                        ' This is raised for every device, including failed ones, and processedDev
                        ' counts failed devices too.
                        RaiseEvent BackupEndDevice(Me, New DeviceEventArgs(currDev, True, processedFile, isDevError))
                        'number of processed device increased
                        processedDev += 1
                    End Try
                Next
                ' The info file is written only when the loop ran to the end without cancellation.
                ' It includes each device's ExtendedInfo.
                If Not WritePackage(bk_devCollection) Then
                    RaiseEvent BackupError(Me, New ExceptionEventArgs(BackupRestoreErrorCodes.BRE_CantReadWriteBkInfo))
                    Exit Sub
                End If
            Catch ex As Exception
                'Catch any unforeseen error and report it
                RaiseEvent BackupError(Me, New ExceptionEventArgs(BackupRestoreErrorCodes.BRE_Generic))
                Exit Sub
            Finally
                ' This is always raised, including on lack of space, cancellation, a missing file
                ' manager or an unexpected exception.
                RaiseEvent BackupEnded(Me, New OperationEventArgs(processedDev, True))
            End Try
        End Sub

        Private Function WritePackage(ByVal lst As DeviceCollection) As Boolean
            Dim memStream As MemoryStream
            Try
                Dim bwriter As New BinaryFormatter()
                'Using it as stream
                memStream = New MemoryStream()
                ' Both objects are serialized into memory before anything touches disk, so a
                ' serialization failure leaves any existing info file untouched.
                Using memStream
                    'Serialize the backup info in memory
                    bwriter.Serialize(memStream, New BRPackageInfo(Me.Description))
                    ' BRPackageInfo is written first and the collection second, in one stream, so
                    ' a reader must deserialize them in that same order.
                    bwriter.Serialize(memStream, lst)

                    'Write data from memstream to disk, using a temp file first
                    Dim tmpFileName As String = Path.GetTempFileName
                    'Directly write the file
                    Using fStream As FileStream = New FileStream(tmpFileName, FileMode.OpenOrCreate)
                        'Write current memStream in tmpFile
                        memStream.WriteTo(fStream)
                        ' GetTempFileName has already created an empty file, so OpenOrCreate opens
                        ' that file. The final copy then overwrites the info file in the backup
                        ' root.
                        fStream.Flush()
                    End Using
                    Try
                        'Copy the temp file using fileManager (to ensure validity of path)
                        Me.FileManager.Copy(tmpFileName, Path.Combine(Me.BackupPath, Me.BackupInfoFile), True)
                    Finally
                        'delete temp file
                        File.Delete(tmpFileName)
                    End Try
                End Using
                'No errors occurred during Serialization process
                Return True
            Catch ex As Exception
                ' Any failure, including an item that cannot be serialized, returns False, and
                ' Backup reports that as BRE_CantReadWriteBkInfo.
                Return False
            End Try
        End Function
    End Class
End Namespace
