Namespace DeviceManagement
''' <summary> Represents a Device's file. </summary>
<System.Serializable()> Public NotInheritable Class DeviceFile
    Implements IEquatable(Of DeviceFile)

    ' Those Fields shouldn't have to change after initialization. 
    Private fl_OriginalName As String
    Private fl_FullName As String
    Private fl_Name As String

    Private fl_Size As Long
    Private fl_CreationDate As Date
    Private fl_Exist As Boolean

    ''' <summary>
    ''' This field is not serialized, so a deserialized instance reports IsLocal = False. Only the
    ''' constructors set it to True.
    ''' </summary>
    <NonSerialized()> Private fl_IsLocal As Boolean
    ''' <summary> Gets a value that determines if the file is a local file.</summary>
    Public ReadOnly Property IsLocal() As Boolean
        Get
            Return fl_IsLocal
        End Get
    End Property
    ''' <summary> Gets the file's size </summary>
    Public ReadOnly Property Size() As Long
        Get
            Return fl_Size
        End Get
    End Property
    ''' <summary>Gets the file's creation date</summary>
    Public ReadOnly Property CreationDate() As Date
        Get
            Return fl_CreationDate
        End Get
    End Property
    ''' <summary> Gets the file's full path (C:\folder1\file.ext)</summary>
    Public ReadOnly Property FullName() As String
        Get
            Return fl_FullName
        End Get
    End Property
    ''' <summary> Gets the File's name, without any path. (file.ext)</summary>
    Public ReadOnly Property Name() As String
        Get
            Return fl_Name
        End Get
    End Property
    ''' <summary> Gets or sets the file's original name. </summary>
    Public Property OriginalFileName() As String
        Get
            Return fl_OriginalName
        End Get
        Private Set(ByVal value As String)
            fl_OriginalName = value
        End Set
    End Property
    Public ReadOnly Property Exist() As Boolean
        Get
            Return fl_Exist
        End Get
    End Property

    ' Use Create().
    Private Sub New(ByVal fInfo As IO.FileInfo)
        fl_Exist = fInfo.Exists
        fl_OriginalName = fInfo.Name
        ' FileInfo.Length throws FileNotFoundException for a missing file, so Create(FileInfo)
        ' returns Nothing instead of an object with Exist = False.
        fl_Size = fInfo.Length
        fl_CreationDate = fInfo.CreationTime
        fl_FullName = fInfo.FullName
        fl_IsLocal = True
        fl_Name = fInfo.Name

    End Sub
    ' Use Create().
    Private Sub New(ByVal filename As String, ByVal oFileName As String)
        ' Existence is checked first because reading Length on a missing file would throw. A
        ' missing file is kept with size 0 and the current time as its creation date.
        If IO.File.Exists(filename) = False Then
            fl_Exist = False
            fl_OriginalName = oFileName
            fl_Size = 0
            fl_CreationDate = Date.Now
            fl_FullName = filename
            fl_IsLocal = True
            fl_Name = IO.Path.GetFileName(filename)
        Else
            Dim inf As New IO.FileInfo(filename)
            fl_Exist = inf.Exists
            fl_OriginalName = inf.Name
            fl_Size = inf.Length
            fl_CreationDate = inf.CreationTime
            fl_FullName = inf.FullName
            fl_IsLocal = True
            fl_Name = inf.Name
        End If
        ' Both branches end here, so OriginalFileName always comes from oFileName, even when the
        ' file exists and inf.Name differs.
        fl_OriginalName = oFileName
    End Sub

    ''' <summary>
    ''' Attempts to create a new Device File object.
    ''' </summary>
    ''' <param name="fInfo">Represents a file that already exists on the hard drive.</param>
    Public Shared Function Create(ByVal fInfo As IO.FileInfo) As DeviceFile
        Try
            If fInfo Is Nothing = True Then Throw New ArgumentNullException

            Return New DeviceFile(fInfo)
        Catch ex As Exception

            ' Any failure, including a null argument or an I/O error, gives Nothing. Callers must
            ' check for it.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Attempts to create a new Device File object.
    ''' </summary>
    ''' <param name="filename">Represents a file's full path. (e.g. C:\foldername\file.ext).</param>
    Public Shared Function Create(ByVal filename As String, ByVal oFileName As String) As DeviceFile
        Try

            ' A null or empty path gives Nothing without touching the disk.
            If String.IsNullOrEmpty(filename) = True Then Return Nothing


            Return New DeviceFile(filename, oFileName)
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    Public Overloads Shared Operator =(ByVal dev1 As DeviceFile, _
                              ByVal dev2 As IO.FileInfo) As Boolean

        ' A Nothing on either side never compares equal, so the matching <> returns True even when
        ' both are Nothing.
        If dev1 Is Nothing OrElse dev2 Is Nothing Then Return False

        If dev1.FullName = dev2.FullName = False Then Return False
        If dev1.Size = dev2.Length = False Then Return False
        ' A match needs the same path, the same length, and the file still existing on disk.
        ' Creation date is not compared.
        If dev2.Exists = True Then Return True

        Return False
    End Operator
    Public Overloads Shared Operator <>(ByVal dev1 As DeviceFile, _
                    ByVal dev2 As IO.FileInfo) As Boolean

        Return Not dev1 = dev2
    End Operator
    Public Overloads Shared Operator =(ByVal dev1 As DeviceFile, _
                              ByVal dev2 As DeviceFile) As Boolean

        If dev1 Is Nothing OrElse dev2 Is Nothing Then Return False

        ' Stored files are equal by OriginalFileName alone, using the culture-sensitive
        ' String.CompareTo.
        Return dev1.OriginalFileName.CompareTo(dev2.OriginalFileName) = 0
    End Operator
    Public Overloads Shared Operator <>(ByVal dev1 As DeviceFile, _
                    ByVal dev2 As DeviceFile) As Boolean

        Return Not dev1 = dev2
    End Operator
    Public Overloads Function Equals(ByVal other As DeviceFile) As Boolean Implements System.IEquatable(Of DeviceFile).Equals
        Return Me = other
    End Function
End Class
End Namespace
