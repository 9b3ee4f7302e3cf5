Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("SYSTEM\CurrentControlSet\Control\Class")> _
        Public ReadOnly Property MainRegKey() As String
            Get
                Return CType(Me("MainRegKey"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("OfflineSystem")> _
        Public ReadOnly Property OfflineKeyName() As String
            Get
                Return CType(Me("OfflineKeyName"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("System32\config\SYSTEM")> _
        Public ReadOnly Property OfflineRegistryPath() As String
            Get
                Return CType(Me("OfflineRegistryPath"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("%COMPUTERNAME%\%NOW%")> _
        Public ReadOnly Property StdBackupPathFormat() As String
            Get
                Return CType(Me("StdBackupPathFormat"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("%CLASSNAME%\%DEVNAME%")> _
        Public ReadOnly Property StdDevicePathFormat() As String
            Get
                Return CType(Me("StdDevicePathFormat"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("%COMPUTERNAME%\BackupInfo.dat")> _
        Public ReadOnly Property StdBackupInfoFile() As String
            Get
                Return CType(Me("StdBackupInfoFile"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("dd/MM/yyyy")> _
        Public ReadOnly Property DateTimePattern() As String
            Get
                Return CType(Me("DateTimePattern"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.Drivers_Backup.My.MySettings
            Get
                Return Global.Drivers_Backup.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
