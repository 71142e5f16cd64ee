' Icon choices for dialogs; several names share one value, e.g. IconError, IconHand and IconStop
' are all 16.
Namespace Administration
<System.CLSCompliant(True)> Public Enum DialogIcon As Integer
    IconNone = 0
    IconError = 16
    IconHand = 16
    IconStop = 16
    IconQuestion = 32
    IconExclamation = 48
    IconWarning = 48
    IconAsterisk = 64
    IconInformation = 64
End Enum
End Namespace
