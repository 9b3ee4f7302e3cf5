Imports System.IO

Namespace DeviceBackupRestore
    ''' <summary>
    ''' Standard implementation of <see cref="BRFileManager">BRFileManager</see> interface.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BRStdFileManager
        Implements BRFileManager

        ' Members
        Private m_dir As String

        ''' <summary>
        ''' Construct a standard file manager based on current backup/restore operation
        ''' </summary>
        ''' <param name="dir">Destination directory of backup or source directory of restore</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal dir As String)
            ' The directory is used only to find the drive for AvailableSpace. The other members
            ' take full paths as given.
            m_dir = dir
        End Sub

        Public Sub Copy(ByVal source As String, ByVal dest As String, ByVal overwrite As Boolean) Implements BRFileManager.Copy
            File.Copy(source, dest, overwrite)
        End Sub

        Public Sub CreateDirectory(ByVal dirName As String) Implements BRFileManager.CreateDirectory
            Directory.CreateDirectory(dirName)
        End Sub

        Public Function DirectoryExists(ByVal dirName As String) As Boolean Implements BRFileManager.DirectoryExists
            Return Directory.Exists(dirName)
        End Function

        Public Function FileExists(ByVal fileName As String) As Boolean Implements BRFileManager.FileExists
            Return File.Exists(fileName)
        End Function

        Public Function AvailableSpace() As Long Implements BRFileManager.AvailableSpace
            ' DriveInfo rejects paths it cannot map to a drive letter, such as network paths. In
            ' that case the space check always passes.
            Try
                ' Info about destination drive
                Dim drive As New DriveInfo(m_dir)
                'Return space available
                Return drive.AvailableFreeSpace
            Catch ex As Exception
                ' Assume a big space available
                Return Long.MaxValue
            End Try
        End Function
    End Class
End Namespace
