Imports Drivers_Backup.DeviceManagement

Namespace DeviceBackupRestore
    ' Serializable class to save information about backup
    <Serializable()> _
    Public Class BRPackageInfo
        ' Members
        Private inf_Desc As String ' User description
        Private inf_SysVersion As Version ' OS version
        Private inf_SysDesc As String ' OS Description
        Private inf_DrvBackVersion As Version ' Version of Drivers Backup
        Private inf_Date As Date ' Creation date
        Private inf_PCName As String ' Machine name

        ' Read-only Properties
        ''' <summary>
        ''' Indicates if operating system of this backup is differente of actual
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsDifferentSystem() As Boolean
            Get
                Try
                    ' CompareTo returns 0 only when major, minor, build and revision all match, so
                    ' any difference counts as a different system. If SystemVersion is Nothing the
                    ' call throws and the Catch reports True.
                    Return Not SystemVersion.CompareTo(New Version(My.Computer.Info.OSVersion)) = 0
                Catch ex As Exception
                    Return True
                End Try
            End Get
        End Property

        Public ReadOnly Property ComputerName() As String
            Get
                Return inf_PCName
            End Get
        End Property

        ''' <summary>
        ''' Returns user description
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Description() As String
            Get
                Return inf_Desc
            End Get
        End Property

        Public ReadOnly Property SystemVersion() As Version
            Get
                Return inf_SysVersion
            End Get
        End Property

        Public ReadOnly Property SystemDescription() As String
            Get
                Return inf_SysDesc
            End Get
        End Property

        Public ReadOnly Property DrvVersion() As Version
            Get
                Return inf_DrvBackVersion
            End Get
        End Property

        Public ReadOnly Property CreationDate() As Date
            Get
                Return inf_Date
            End Get
        End Property

        ''' <summary>
        ''' Construct an object and populate it with properties
        ''' </summary>
        ''' <param name="desc">User description</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal desc As String)
            ' Fields are filled in this order. If one lookup throws, that field and every later
            ' one keep their defaults (Nothing, or Date.MinValue for the date).
            Try
                ' Populating properties
                inf_Desc = desc ' User description
                inf_SysDesc = My.Computer.Info.OSFullName ' OS Name
                inf_DrvBackVersion = My.Application.Info.Version ' Drivers backup version
                inf_Date = Date.Now ' Creation date
                inf_PCName = My.Computer.Name ' Machine Name
                inf_SysVersion = New Version(My.Computer.Info.OSVersion) ' OS Version
            Catch ex As Exception
                ' Nothing to do
            End Try
        End Sub

        ''' <summary>
        ''' Private, so the only way for callers to build an instance is New(desc).
        ''' </summary>
        Private Sub New()
            ' Don't let it be used
        End Sub
    End Class
End Namespace
