' Provides access to the filter task table, whose action codes are listed in the nested Actions
' constants. The keyed constructor scopes the adapter by task locator id, postoffice account and
' mailbox. Filters.Delete builds one such provider per filter and purges it. GetDescription turns
' an action code into display text, and its Context argument only alters the header action.
Imports CylaTia.Configuration.Schemas
Imports CylaTia.Configuration.AdapterBase

Namespace Configuration.Providers
  Public Class FilterTask
    Inherits ProviderBase

#Region " Sub New "

    ''' <summary>
    ''' Passes Nothing as the scope and no host.
    ''' </summary>
    Public Sub New()
      MyBase.New(Tables.FilterTask, Nothing, AdapterAccess.ReadWrite)
    End Sub

    ''' <summary>
    ''' Each non-empty argument becomes both a match rule and a preset property, while an empty one
    ''' adds neither. The postoffice is stored in the Account column here, as in Filters, whereas
    ''' FilterCriteria uses a Postoffice column.
    ''' </summary>
    Public Sub New(ByVal TaskLocatorId As String, _
                   ByVal Postoffice As String, _
                   ByVal Mailbox As String, Optional ByVal sHost As String = Nothing)

      Dim CM As New ColumnMatchingRules

      If Not String.IsNullOrEmpty(TaskLocatorId) Then
        CM.AddRule(FilterTaskColumns.TaskLocatorId, TaskLocatorId, False, True, False)
        MyBase.SetProperty(FilterTaskColumns.TaskLocatorId, TaskLocatorId)
      End If

      If Not String.IsNullOrEmpty(Postoffice) Then
        CM.AddRule(FilterTaskColumns.Account, Postoffice, False, True, False)
        MyBase.SetProperty(FilterTaskColumns.Account, Postoffice)
      End If

      If Not String.IsNullOrEmpty(Mailbox) Then
        CM.AddRule(FilterTaskColumns.Mailbox, Mailbox, False, True, False)
        MyBase.SetProperty(FilterTaskColumns.Mailbox, Mailbox)
      End If

      ' The adapter is bound after the three checks. For example, Filters.Delete passes
      ' RelatedFilterId as TaskLocatorId, so the scope holds rules on that locator id plus the
      ' postoffice and mailbox whenever those are non-empty.
      Call SetAdapter(Tables.FilterTask, CM, AdapterAccess.ReadWrite, sHost)
    End Sub

#End Region

#Region " Actions "

    ''' <summary>
    ''' Holds sixteen action codes, and GetDescription has a case for each one. A code spelled any
    ''' other way falls to its default text.
    ''' </summary>
    Public Class Actions
      Public Const MoveItem As String = "MOVE"
      Public Const CopyItem As String = "COPY"
      Public Const MoveToJunk As String = "JUNK"
      Public Const DeleteItem As String = "DELETE"
      Public Const MoveToQuarantine As String = "QUARANTINE"
      Public Const CopyToBadMail As String = "COPY_TO_BADMAIL"
      Public Const CopyToQuarantine As String = "COPY_TO_QUARANTINE"
      Public Const NotifySender As String = "NOTIFY_SENDER"
      Public Const NotifyRecipients As String = "NOTIFY_RECIPIENTS"
      Public Const NotifyAddress As String = "NOTIFY_ADDRESS"
      Public Const ForwardToAddress As String = "FORWARD_TO_ADDRESS"
      Public Const ExecuteApplication As String = "EXECUTE_APPLICATION"
      Public Const AddHeader As String = "ADD_HEADER"
      Public Const AddSubjectPrefix As String = "ADD_SUBJECT_PREFIX"
      Public Const ExtraActionMarkAsSpam As String = "EXTRA_ACTION_MARKASSPAM"
      Public Const StopProcessing As String = "STOP_PROCESSING"
    End Class

#End Region

#Region " Action Descriptions "

    ''' <summary>
    ''' Return a description for the specified code
    ''' </summary>
    ''' <param name="TaskId">The task to identify</param>
    ''' <param name="Context">The context in which to define the action</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Public Function GetDescription(ByVal TaskId As String, Optional ByVal Context As String = "") As String
      ' TaskId is compared against the Actions constants. An unrecognised code returns
      ' "Unspecified criteria".
      Select Case TaskId
        Case Actions.MoveItem
          Return "Move Message to Folder"
        Case Actions.CopyItem
          Return "Copy Message to Folder"
        Case Actions.MoveToJunk
          Return "Move To Junk"
        Case Actions.DeleteItem
          Return "Delete Message"
        Case Actions.MoveToQuarantine
          Return "Move To Quarantine"
        Case Actions.CopyToBadMail
          Return "Copy Message to Bad Mail"
        Case Actions.CopyToQuarantine
          Return "Copy the message to the Quarantine directory"
        Case Actions.NotifySender
          Return "Notify Sender by attaching the following message"
        Case Actions.NotifyRecipients
          Return "Notify Recipients by attaching the following message"
        Case Actions.NotifyAddress
          Return "Notify address by attaching the following message"
        Case Actions.ForwardToAddress
          Return "Forward message to specified recipient."
        Case Actions.ExecuteApplication
          Return "Execute an application"
        Case Actions.AddHeader
          ' Context matters only for this code. Nothing or an empty string gives the plain text,
          ' while any other value, for example "X-Tag", gives the "(custom)" variant.
          If String.IsNullOrEmpty(Context) Then
            Return "Add a header to a message"
          Else
            Return "Add a header to a message (custom)"
          End If
        Case Actions.AddSubjectPrefix
          Return "Add a prefix to the subject of the message"
        Case Actions.ExtraActionMarkAsSpam
          Return "Mark As Spam"
        Case Actions.StopProcessing
          Return "Stop Processing"
        Case Else
          Return "Unspecified criteria"
      End Select
    End Function

#End Region

  End Class
End Namespace
