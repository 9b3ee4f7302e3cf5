''' <summary>
''' Values shared by the backup classes: the computer name used in backup paths and the Windows
''' folder in which driver files are looked for.
''' </summary>
Public Module Utils
    Private m_computerName As String ' Name set for an offline system
    Private m_sysDir As String ' Windows folder of an offline system

    ''' <summary>
    ''' Gets or sets the computer name; when none is set, it is this computer's name.
    ''' </summary>
    Public Property ComputerName() As String
        Get
            If String.IsNullOrEmpty(m_computerName) Then Return My.Computer.Name
            Return m_computerName
        End Get
        Set(ByVal value As String)
            m_computerName = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the Windows folder: the offline system's, or the SystemRoot of the live one.
    ''' </summary>
    Public ReadOnly Property WindowsDirectory() As String
        Get
            If String.IsNullOrEmpty(m_sysDir) Then Return Environment.GetEnvironmentVariable("SystemRoot")
            Return m_sysDir
        End Get
    End Property

    ''' <summary>
    ''' Sets the Windows folder of an offline system, or "" for the live system.
    ''' </summary>
    Public Sub InitUtils(ByVal sysDir As String)
        m_sysDir = sysDir
    End Sub

    ''' <summary>
    ''' Returns the text without the characters that a file name may not hold.
    ''' </summary>
    Public Function PathStringFilter(ByVal text As String) As String
        Dim retVal As New System.Text.StringBuilder
        For Each c As Char In text
            If AscW(c) >= 32 AndAlso "\/:*?""<>|".IndexOf(c) < 0 Then retVal.Append(c)
        Next
        Return retVal.ToString()
    End Function
End Module
