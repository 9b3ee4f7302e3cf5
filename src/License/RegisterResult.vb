Namespace License
    ''' <summary>
    ''' Specifies the result of license registration
    ''' </summary>
    Public Enum RegisterResult
        ''' <summary>
        ''' Success is 0, the default value, so an unassigned RegisterResult reads as a successful
        ''' registration.
        ''' </summary>
        Success ''' <summary>The license registration was successfully done.</summary>
        CustomerNotFound ''' <summary>The license key associated to the customer wasn't found.</summary>
        ExceededLimits ''' <summary>The PC exceeded the number of licenses available to it.</summary>
        GenericError ''' <summary>Rised when a generic error appens during the registration phase.</summary>
        ConnectionError ''' <summary>Rised when the connection with our servers fails.</summary>
    End Enum
End Namespace
