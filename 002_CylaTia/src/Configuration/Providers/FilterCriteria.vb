' Reads and writes rows of the filter criteria table for a postoffice mailbox. The keyed
' constructor narrows the adapter scope by criteria id, postoffice and mailbox before any lookup.
' Add fills in a default list of file extensions when a criterion of type 9 arrives without
' values, then hands the row to the base Add. SetCriteria rewrites the values and status of
' criteria matched by type through the base Edit. Filters.Delete builds one of these providers for
' each filter it removes and purges it.
Imports CylaTia.Configuration.Schemas
Imports CylaTia.Configuration
Imports CylaTia.Configuration.AdapterBase

Namespace Configuration.Providers
  Public Class FilterCriteria
    Inherits ProviderBase

#Region " Sub New "

    ''' <summary>
    ''' Passes Nothing as the scope and no host, unlike the keyed constructor below.
    ''' </summary>
    Public Sub New()
      MyBase.New(Tables.FilterCriteria, Nothing, AdapterAccess.ReadWrite)
    End Sub

    ''' <summary>
    ''' Each non-empty argument becomes both a match rule in the scope and a preset property on this
    ''' instance. An empty or Nothing argument adds neither, which leaves that column out of the
    ''' scope.
    ''' </summary>
    Public Sub New(ByVal CriteriaId As String, _
                   ByVal Postoffice As String, _
                   ByVal Mailbox As String, Optional ByVal sHost As String = Nothing)
      Dim CM As New ColumnMatchingRules

      If Not String.IsNullOrEmpty(CriteriaId) Then
        CM.AddRule(FilterCriteriaColumns.CriteriaId, CriteriaId, False, True, False)
        MyBase.SetProperty(FilterCriteriaColumns.CriteriaId, CriteriaId)
      End If

      If Not String.IsNullOrEmpty(Postoffice) Then
        CM.AddRule(FilterCriteriaColumns.Postoffice, Postoffice, False, True, False)
        MyBase.SetProperty(FilterCriteriaColumns.Postoffice, Postoffice)
      End If

      If Not String.IsNullOrEmpty(Mailbox) Then
        CM.AddRule(FilterCriteriaColumns.Mailbox, Mailbox, False, True, False)
        MyBase.SetProperty(FilterCriteriaColumns.Mailbox, Mailbox)
      End If

      ' The adapter is bound only after all three checks, so it receives every rule gathered
      ' above. For example, CriteriaId "5" with Postoffice set and an empty Mailbox yields a
      ' two-rule scope on criteria id and postoffice.
      Call SetAdapter(Tables.FilterCriteria, CM, AdapterAccess.ReadWrite, sHost)
    End Sub

#End Region

    ''' <summary>
    ''' Get the criteria description for the specified MEMFC index
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCriteriaDescription(ByVal Index As Integer) As String
      ' Maps the numeric criteria type to display text. Only 1 through 27 are recognised; 0,
      ' negatives and anything from 28 up fall to "Unknown Description". Add uses the same
      ' numbering, where type 9 triggers the default extension list.
      Select Case Index
        Case 1 ' CRITERIA_SUBJECT_CONTAINS
          Return "Where the Subject header line contains specific words"
        Case 2 ' CRITERIA_BODY_CONTAINS
          Return "Where the message body contains specific words"
        Case 3 ' CRITERIA_TO_CONTAINS
          Return "Where the To header line contains specific words"
        Case 4 ' CRITERIA_CC_CONTAINS
          Return "Where the CC header line contains specific words"
        Case 5 ' CRITERIA_ADDRESSEDTO_CONTAINS
          Return "Where the To Or CC header line contains specific words"
        Case 6 ' CRITERIA_PRIORITY
          Return "Where the message Is marked as priority"
        Case 7 ' CRITERIA_FROM_CONTAINS
          Return "Where the From header line contains specific words"
        Case 8 ' CRITERIA_MESSAGE_SIZE
          Return "Where the message size is more than limit"
        Case 9 ' CRITERIA_HAS_ATTACHMENT2
          Return "Where the message has attachments"
        Case 10 ' CRITERIA_HAS_ATTACHMENT
          Return "Where the message has an attachment"
        Case 11 ' CRITERIA_SECURITY_PROCESSING
          Return "Where the message is secure"
        Case 12 ' CRITERIA_HEADER_CONTAINS
          Return "Where a message header contains specific words"
        Case 13 ' CRITERIA_IDENTIFIED_AS_SPAM
          Return "Where the message has over a certain spam probability"
        Case 14 ' CRITERIA_MATCHED_ANTISPAM
          Return "Where the SPF tests return results matching"
        Case 15 ' CRITERIA_MATCHED_ANTIVIRUS
          Return "Where the message contains a virus"
        Case 16 ' CRITERIA_ALL_MESSAGES
          Return "All Messages - Process this filter actions for all messages"
        Case 17 ' CRITERIA_AUTHENTICATED_SENDER
          Return "Where the sender has authenticated"
        Case 18 ' CRITERIA_ORIGINATOR_IP
          Return "Where the originators IP address matches"
        Case 19 ' CRITERIA_CONNECTED_POSTOFFICE
          Return "Where the message is associated with this postoffice"
        Case 20 ' CRITERIA_CONNECTED_CONNECTOR
          Return "Where the message is associated with this connector"
        Case 21 ' CRITERIA_CONTAINS_BLACKLISTED_URL
          Return "Where the message contains a URL to a blacklisted IP address"
        Case 22
          Return "Where the MIME boundary headers contain specific words"
        Case 23
          Return "Where the sender IP address Is whitelisted"
        Case 24 ' CRITERIA_MATCHED_ANTISPAM_HEADER
          Return "Where the message DKIM verification return results matching"
        Case 25 ' CRITERIA_MATCHED_ANTISPAM_SA
          Return "Where the message fails SpamAssassin verification"
        Case 26 ' CRITERIA_ORIGINATOR_COUNTRY_IN
          Return "Where the originating country matches"
        Case 27 ' CRITERIA_ORIGINATOR_COUNTRY_NOT-IN
          Return "Where the originating country does not match"
        Case Else
          Return "Unknown Description"
      End Select
    End Function

#Region " Overrides "

    ''' <summary>
    ''' Add a filter criteria to the database. 
    ''' </summary>
    ''' <param name="Values"></param>
    ''' <param name="bCommit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Function Add(ByVal Values As ColumnValues, Optional ByVal bCommit As Boolean = True) As Boolean
      ' A Nothing collection is refused with False before anything reaches the base Add.
      If Values IsNot Nothing Then
        ' The type column decides whether a default value list is needed. A row with no type
        ' column set skips the default entirely.
        Dim CriteriaType As ColumnValue = Values.GetByIndex(FilterCriteriaColumns.Type)
        ' If the criteria type is - Attachment file extension
        '
        If CriteriaType IsNot Nothing AndAlso CriteriaType.Value = "9" Then
          ' Get the params column
          '
          Dim Params As ColumnValue = Values.GetByIndex(FilterCriteriaColumns.Values)
          ' Only a missing values column gets the default. A values column that is present is kept
          ' as given, even if the caller set it to an empty string.
          If Params Is Nothing Then
            ' Use the default string of dodgy extensions
            '
            Values.AddValue(FilterCriteriaColumns.Values, "*.386,*.ade,*.adp,*.adt,*.bas,*.bat,*.cmd,*.com,*.crt,*.dot,*.exe,*.hta,*.inf,*.ini,*.ins,*.isp,*.js,*.jse,*.msi,*.msp,*.ov,*.pcd,*.pif,*.reg,*.scr,*.sct,*.shs,*.sys,*.vb,*.vbe,*.vbs,*.wsc,*.wsf", False, True)
          End If
        End If
        ' Every non-Nothing collection reaches the base Add, with or without the injected default,
        ' and bCommit passes through unchanged.
        Return MyBase.Add(Values, bCommit)
      Else
        Return False
      End If
    End Function

    Overloads Function Delete(Optional ByVal Criteria As ColumnMatchingRules = Nothing, _
        Optional ByVal bDeleteFirstOnly As Boolean = False, _
        Optional ByVal bCommit As Boolean = True) As Boolean
      ' Forwards unchanged to the base Delete. Filters.Delete clears criteria rows through Purge
      ' rather than through this method.
      Return MyBase.Delete(Criteria, bDeleteFirstOnly, bCommit)
    End Function
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Set Criteria
    ''' </summary>
    ''' <param name="RuleId"></param>
    ''' <param name="sValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetCriteria(ByVal RuleId As Integer, _
                                ByVal sValue As String, Optional ByVal Status As Integer = 1) As Boolean

      ' Rows are matched by criteria type alone. For example, RuleId 13 with sValue "80" asks Edit
      ' to set values to "80" and status to 1 on rows of type 13.
      Dim CM As New ColumnMatchingRules
      CM.AddRule(FilterCriteriaColumns.Type, RuleId, False, True)
      Dim Values As New ColumnValues
      Values.AddValue(FilterCriteriaColumns.Values, sValue, False, True)
      ' Status is widened to Long, matching the 1L literal that Domain.Add stores in its status
      ' column. The default of 1 applies when the caller omits it.
      Values.AddValue(FilterCriteriaColumns.Status, CLng(Status), False, True)
      ' Returns whatever the base Edit reports for the match rules and new values.
      Return Edit(CM, Values)
    End Function

#End Region

  End Class
End Namespace
