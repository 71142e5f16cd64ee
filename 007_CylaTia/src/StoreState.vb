''' <summary>
''' Marks a store as Closed (0, the enum default) or Open.
''' </summary>
Public Enum StoreState
    Closed = 0
    Open = 1
End Enum
