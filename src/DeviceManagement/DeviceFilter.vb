' Holds the criteria used to pick devices: OEM or other provider, one exact device class, a
' signing requirement, and one portability level. Match combines them so that a device must pass
' all of them. The default constructor sets every criterion to "any", so that filter matches every
' device.
Namespace DeviceManagement
Public Class DeviceFilter
    Private flt_MustSigned As Boolean = False
    Private flt_Provider As DeviceFilterProviders = DeviceFilterProviders.Prov_All
    ''' <summary>
    ''' -1 stands for no portability criterion, which is how Match reads it.
    ''' </summary>
    Private flt_Compatibility As DevicePortability = -1
    Private flt_DeviceClass As DeviceClass = Nothing

    Public Enum DeviceFilterProviders
        Prov_All
        Prov_Oem
        Prov_Others
    End Enum


    Public Sub New()
        flt_Compatibility = -1
        flt_DeviceClass = Nothing

        flt_MustSigned = False
        flt_Provider = DeviceFilterProviders.Prov_All
    End Sub

    Public Sub New(mustSigned As Boolean, provType As DeviceFilterProviders, compLevel As DevicePortability, devClass As DeviceClass)
        flt_MustSigned = mustSigned
        flt_DeviceClass = devClass
        flt_Provider = provType
        flt_Compatibility = compLevel
    End Sub

    Public Property Portability() As DevicePortability
        Get
            Return flt_Compatibility
        End Get
        Set(ByVal value As DevicePortability)
            flt_Compatibility = value
        End Set
    End Property
    Public Property DeviceClassInfo() As DeviceClass
        Get
            Return flt_DeviceClass
        End Get
        Set(ByVal value As DeviceClass)
            flt_DeviceClass = value
        End Set
    End Property

    Public Property MustSigned() As Boolean
        Get
            Return flt_MustSigned
        End Get
        Set(ByVal value As Boolean)
            flt_MustSigned = value
        End Set
    End Property

    Public Property ProviderType() As DeviceFilterProviders
        Get
            Return flt_Provider
        End Get
        Set(ByVal value As DeviceFilterProviders)
            flt_Provider = value
        End Set
    End Property

    ''' <summary>
    ''' Criteria are tested in order, and the first failure returns False. For example, a Prov_Oem
    ''' filter with MustSigned set passes an unsigned OEM driver at the provider check but rejects
    ''' it at the signing check.
    ''' </summary>
    Public Function Match(dv As Device) As Boolean
        Select Case Me.flt_Provider
            Case DeviceFilterProviders.Prov_Oem
                If Not dv.IsOemDriver Then Return False
            Case DeviceFilterProviders.Prov_Others
                If dv.IsOemDriver Then Return False
        End Select

        If Me.flt_DeviceClass IsNot Nothing Then
            ' This compares references, so the filter's DeviceClass must be the same instance the
            ' device points to, not an equal one from another scan.
            If dv.ClassInfo IsNot Me.flt_DeviceClass Then Return False
        End If

        If Me.flt_MustSigned = True AndAlso dv.IsDigitalSigned = False Then Return False
        ' This requires an exact level, not a minimum.
        If Me.flt_Compatibility <> -1 AndAlso dv.PortabilityLevel <> Me.flt_Compatibility Then Return False

        Return True
    End Function

End Class
End Namespace
