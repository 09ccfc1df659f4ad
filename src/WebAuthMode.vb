''' <summary>
''' The values of the authentication:type appSetting.
''' </summary>
Friend Enum WebAuthMode
    Windows
    Local
    AzureAD
End Enum
