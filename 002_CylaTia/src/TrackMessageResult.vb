''' <summary>
''' Holds a log time, a message ID and data, all strings, set together by the constructor.
''' </summary>
Public Class TrackMessageResult
    Public LogTime As String
    Public MessageID As String
    Public Data As String

    Public Sub New(LogTime As String, MessageId As String, Data As String)
        Me.LogTime = LogTime
        Me.MessageID = MessageId
        Me.Data = Data
    End Sub

End Class
