' Login outcomes: zero is success, other values describe verification-code problems.
Namespace Administration
<System.CLSCompliant(True)> Public Enum LoginResultCodes
    Success = 0
    InvalidVerificationCode = 1
    ConfigureVerificationCode = 2
    VerificationCodeRequired = 3
End Enum
End Namespace
