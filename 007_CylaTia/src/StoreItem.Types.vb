Partial Public Class StoreItem

    ''' <summary>Message classes of mail items.</summary>
    Public Enum oMailMessage_t As Long
        okMailMessage = ItemClass.ME_MSG_CLASS_NOTE
    End Enum

End Class
