' Gives fixed numeric codes to device registration errors. The numbering skips 2, 5, 10 and 12, so
' only the listed values have names.
Namespace Microsoft.Crm.Services.Utility
    Public Enum DeviceRegistrationErrorCode
        
        Unknown = 0
        
        InterfaceDisabled = 1
        
        InvalidRequestFormat = 3
        
        UnknownClientVersion = 4
        
        BlankPassword = 6
        
        MissingDeviceUserNameOrPassword = 7
        
        InvalidParameterSyntax = 8
        
        InvalidCharactersInCredentials = 9
        
        InternalError = 11
        
        DeviceAlreadyExists = 13
    End Enum
End Namespace
