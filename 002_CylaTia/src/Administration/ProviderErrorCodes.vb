' Provider error codes; the listed value marks a password rejected by policy.
Namespace Administration
Public Enum ProviderErrorCodes As Integer
    ' SetPassword
    ' SetSystemOption
    PasswordDoesNotSatisfyPolicy = &H8001
End Enum
End Namespace
