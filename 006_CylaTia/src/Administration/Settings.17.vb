' Writes one administrative setting's value to the store named by its source string and reports
' whether the write worked. SetValue first makes sure the source is expanded and the value is
' normalised and valid. It then dispatches on the text before the first colon of the source:
' registry keys, global, postoffice or mailbox system options, list, domain, mailbox and login
' records, footer annotation files, or SMTP authentication controls. Record-based targets are read
' through a wrapper, one field is replaced from the setting's value, and the whole record is
' written back, with qualifiers such as postoffice, mailbox, list or domain arriving in the
' optional dictionary. Each branch leaves an integer result where 0 means failure, and the shared
' exit records an error string only in that case, while SerializeValueList joins key/value pair
' values into one delimited string.
Imports System.Xml.Serialization
Imports System.Security.Principal
Imports CylaTia.Administration.Web.ServerConfiguration


Namespace Administration
Partial Public Class Settings
    
    Partial Public Class Setting

        ''' <summary>
        ''' Returns True when the chosen target reported success, because any nonzero iResult at the
        ''' Complete label counts as success; on failure ErrorString receives the message built
        ''' along the way. dicParams supplies qualifiers under fixed keys ("Postoffice", "Mailbox",
        ''' "ListName", "Domain"). The list, domain, mailbox and pofooterstatus branches, and
        ''' postoffice keys other than the Geo-Login ones, return False without writing when the
        ''' dictionary is missing or lacks the key they need.
        ''' </summary>
        Public Function SetValue(Optional ByVal dicParams As Generic.Dictionary(Of String, String) = Nothing) As Boolean
            ' iResult starts at 0, so any branch that never assigns it ends as a failure.
            Dim iResult As Integer
            ' sError holds the message that is copied to ErrorString only when iResult ends at 0;
            ' some failure paths leave it empty.
            Dim sError As String = ""

            iResult = 0

            ' The source is read once here, and its text before the first colon selects the
            ' storage technique below.
            Dim sSource As String = Me.source

            If Not String.IsNullOrEmpty(sSource) Then

                Dim sComment As String = ""

                ' Expansion runs at most once per setting, guarded by SourceExpanded, and happens
                ' before the value is normalised and validated.
                If Not SourceExpanded Then
                    ExpandSettingSource(Me)
                End If

                ' Because normalising comes before IsValidValue, validation and every write below
                ' see the normalised form of Me.value rather than the raw input.
                NormalizeValue()

                ' An invalid value stops here with a message naming the setting id, and nothing is
                ' written.
                If (Not Me.IsValidValue()) Then
                    sError = "The value specified for " + id + " was invalid"
                    iResult = 0
                Else

                    ' For example, a source of "registry:HKEY_LOCAL_MACHINE\Software\App" splits
                    ' into "registry" and "HKEY_LOCAL_MACHINE\Software\App". Only parts(0) and,
                    ' for the registry, parts(1) are used, so text after a second colon is
                    ' ignored.
                    Dim parts As String() = Split(sSource, ":")

                    Dim Technique As String = parts(0)

                    Select Case Technique
                        Case "registry"

                            Dim path As String = parts(1)
                            ' The hive prefix is stripped so the path is relative to the root
                            ' handle passed as the last argument of the registry calls; the
                            ' example above becomes "Software\App".
                            path = path.Replace("HKEY_LOCAL_MACHINE\", "")

                            ' Only "regsz" and "dword" are written, so another datatype leaves
                            ' iResult at 0 with an empty message.
                            Select Case Me.datatype
                                Case "regsz"
                                    ' The registry helper returns 1 on success, and any other code
                                    ' is treated as a failure.
                                    iResult = RegistryAccess.SetRegistryString(path, Me.keyname, Me.value, -2147483646)

                                    ' The failure message names the registry path and key, the
                                    ' current thread principal when one is set, and the raw API
                                    ' code.
                                    If iResult <> 1 Then
                                        sError = "SetRegistryString failed for: " + path + "::" + Me.keyname


                                        Dim p As IPrincipal = System.Threading.Thread.CurrentPrincipal

                                        If Not p Is Nothing Then
                                            sError = sError + " as " + p.Identity.Name
                                        End If

                                        sError = sError + ", APIResult =" & iResult
                                        ' Resetting to 0 matters because the exit treats any
                                        ' nonzero result as success, so a nonzero failure code
                                        ' would otherwise be reported as True.
                                        iResult = 0
                                       
                                    End If


                                Case "dword"

                                    ' IsNumeric guards CLng, so text such as "abc" produces a
                                    ' readable message instead of a conversion exception.
                                    If IsNumeric(Me.value) Then
                                        iResult = RegistryAccess.SetRegistryLong(path, Me.keyname, CLng(Me.value), -2147483646)

                                        If iResult <> 1 Then
                                            sError = "SetRegistryLong failed for: " + path + "::" + Me.keyname

                                            Dim p As IPrincipal = System.Threading.Thread.CurrentPrincipal

                                            If Not p Is Nothing Then
                                                sError = sError + " as " + p.Identity.Name
                                            End If

                                            sError = sError + ", APIResult =" & iResult

                                            ' As in the string case, the code is folded to 0 after
                                            ' being recorded in the message.
                                            iResult = 0

                                        End If
                                    Else
                                        iResult = 0
                                        sError = "The value passed was not numeric"
                                    End If
                            End Select

                        ' Global options are written under the "GLOBAL" name in system-global
                        ' scope, except the two Geo-Login keys, which are handled first.
                        Case "global"

                            ' Geo Login Restriction is processed at a postoffice level, but is set to global (MEGeoLoginRestriction.aspx)
                            ' Needs to be done this way and not an special handling case due to Settings page processing

                            If keyname = "Geo-Login-Restriction" Then
                                ' Geo login restriction is delegated to SetGeoRestriction with the
                                ' qualifiers and a second argument of 0; the postoffice branch
                                ' passes 1 for the same key.
                                iResult = SetGeoRestriction(dicParams, 0)
                            ElseIf keyname = "Geo-Login-RestrictionType" Then
                                ' Not Implented, included as per controls
                                iResult = 1
                            Else
                                ' SetSystemOption reports failure as 0, unlike the registry
                                ' helpers, so only 0 is checked here.
                                iResult = SystemOption.SetSystemOption(SystemOptionScope.SystemGlobal, "GLOBAL", Me.keyname, Me.value, "")

                                If iResult = 0 Then

                                    sError = "Set global option failed for: " + Me.keyname

                                    Dim p2 As IPrincipal = System.Threading.Thread.CurrentPrincipal

                                    If Not p2 Is Nothing Then
                                        sError = sError + " as " + p2.Identity.Name
                                    End If

                                    ' This message is built only when iResult is 0, so it always
                                    ' ends with "APIResult =0".
                                    sError = sError + ", APIResult =" & iResult

                                End If
                            End If

                        ' Both blacklist kinds share SetRDNSBlackLists and are told apart by the
                        ' second argument, 1 here and 2 for URL lists. Its outcome is not checked,
                        ' so the branch always reports success.
                        Case "rdnsblacklists"
                            Settings.SetRDNSBlackLists(Me.value, 1)
                            iResult = 1
                        Case "urlblacklists"
                            Settings.SetRDNSBlackLists(Me.value, 2)
                            iResult = 1
                        ' List settings read the current list, change one field on a copy and
                        ' write every field back through EditList.
                        Case "list"

                            If Not dicParams Is Nothing Then

                                Dim sPostoffice As String = ""

                                ' TryGetValue leaves the variable at Nothing when the key is
                                ' missing, so the IsNullOrEmpty test below treats absent and blank
                                ' qualifiers alike.
                                dicParams.TryGetValue("Postoffice", sPostoffice)

                                Dim sList As String = ""
                                dicParams.TryGetValue("ListName", sList)

                                If Not String.IsNullOrEmpty(sPostoffice) And Not String.IsNullOrEmpty(sList) Then

                                    Using ListWrapper As New List

                                        ' Only AccountName and ListName identify the list; the
                                        ' remaining fields are primed with blank text and -1
                                        ' before GetList is called.
                                        With ListWrapper

                                            .AccountName = sPostoffice
                                            .ListName = sList
                                            .Description = ""
                                            .FooterAnnotation = ""
                                            .FooterAnnotationStatus = -1
                                            .HeaderAnnotation = ""
                                            .HeaderAnnotationStatus = -1
                                            .ListAddress = ""
                                            .ListStatus = -1
                                            .ListType = -1
                                            .ModeratorAddress = ""

                                            ' GetList must return 1; otherwise nothing is edited
                                            ' and iResult stays 0 with no message.
                                            If .GetList = 1 Then

                                                ' Edits go to a clone, so the wrapper keeps the
                                                ' values as read while EditList receives the clone's
                                                ' full set of fields.
                                                Dim oUpdate As List = .Clone

                                                'Do the update
                                                iResult = 1

                                                ' The setting id picks the one field to replace. An
                                                ' id that matches no case leaves the clone
                                                ' unchanged, so EditList rewrites the values just
                                                ' read. Me.value is assigned as it stands and relies
                                                ' on Visual Basic's implicit conversion for any
                                                ' numeric fields.
                                                Select Case Me.id

                                                    Case "listListType"
                                                        oUpdate.ListType = Me.value
                                                    Case "listAccountName"
                                                        oUpdate.AccountName = Me.value
                                                    Case "listListName"
                                                        oUpdate.ListName = Me.value
                                                    Case "listDescription"
                                                        oUpdate.Description = Me.value
                                                    Case "listListStatus"
                                                        oUpdate.ListStatus = Me.value
                                                    Case "listHeaderAnnotationStatus"
                                                        oUpdate.HeaderAnnotationStatus = Me.value
                                                    Case "listHeaderAnnotation"
                                                        oUpdate.HeaderAnnotation = Me.value
                                                    Case "listFooterAnnotationStatus"
                                                        oUpdate.FooterAnnotationStatus = Me.value
                                                    Case "listFooterAnnotation"
                                                        oUpdate.FooterAnnotation = Me.value
                                                    Case "listModeratorAddress"
                                                        oUpdate.ModeratorAddress = Me.value
                                                    Case "listListAddress"
                                                        oUpdate.ListAddress = Me.value


                                                    Case "listSubscribeMessageFileStatus"
                                                        oUpdate.SubscribeMessageFileStatus = Me.value
                                                    Case "listSubscribeMessageFile"
                                                        oUpdate.SubscribeMessageFile = Me.value

                                                    Case "listUnsubscribeMessageFileStatus"
                                                        oUpdate.UnsubscribeMessageFileStatus = Me.value
                                                    Case "listUnsubscribeMessageFile"
                                                        oUpdate.UnsubscribeMessageFile = Me.value

                                                    Case "listSubjectSuffixStatus"
                                                        oUpdate.SubjectSuffixStatus = Me.value
                                                    Case "listSubjectSuffix"
                                                        oUpdate.SubjectSuffix = Me.value

                                                    Case "listSubjectPrefixStatus"
                                                        oUpdate.SubjectPrefixStatus = Me.value
                                                    Case "listSubjectPrefix"
                                                        oUpdate.SubjectPrefix = Me.value

                                                    Case "listOwner"
                                                        oUpdate.Owner = Me.value

                                                    Case "listHelpMessageFileStatus"
                                                        oUpdate.HelpMessageFileStatus = Me.value
                                                    Case "listHelpMessageFile"
                                                        oUpdate.HelpMessageFile = Me.value

                                                    Case "listRemovalMessageFileStatus"
                                                        oUpdate.RemovalMessageFileStatus = Me.value
                                                    Case "listRemovalMessageFile"
                                                        oUpdate.RemovalMessageFile = Me.value

                                                    Case "listReplyToMode"
                                                        oUpdate.ReplyToMode = Me.value
                                                    Case "listMaxMessageSize"
                                                        oUpdate.MaxMessageSize = Me.value
                                                    Case "listPostingMode"
                                                        oUpdate.PostingMode = Me.value
                                                    Case "listSubScriptionMode"
                                                        oUpdate.SubScriptionMode = Me.value
                                                    Case "listAuthenticationMode"
                                                        oUpdate.AuthenticationMode = Me.value
                                                    Case "listPassword"
                                                        oUpdate.Password = Me.value

                                                    Case "listDigestMode"
                                                        oUpdate.DigestMode = Me.value
                                                    Case "listDigestMailbox"
                                                        oUpdate.DigestMailbox = Me.value
                                                    Case "listDigestAnnotationMode"
                                                        oUpdate.DigestAnnotationMode = Me.value
                                                    Case "listDigestAttachmentMode"
                                                        oUpdate.DigestAttachmentMode = Me.value
                                                    Case "listDigestMessageSeparationMode"
                                                        oUpdate.DigestMessageSeparationMode = Me.value
                                                    Case "listDigestSchedulingStatus"
                                                        oUpdate.DigestSchedulingStatus = Me.value
                                                    Case "listDigestSchedulingMode"
                                                        oUpdate.DigestSchedulingMode = Me.value
                                                    Case "listDigestSchedulingInterval"
                                                        oUpdate.DigestSchedulingInterval = Me.value

                                                    Case "listFromAddressMode"
                                                        oUpdate.FromAddressMode = Me.value
                                                End Select

                                                ' EditList's result replaces the provisional 1, so
                                                ' the setting succeeds only if the write does. Every
                                                ' field is passed by position, so the argument order
                                                ' must match EditList's parameter list exactly.
                                                iResult = .EditList(oUpdate.Description, oUpdate.AccountName, oUpdate.ListName, oUpdate.ListType, oUpdate.ListStatus, _
                                                                                    oUpdate.HeaderAnnotationStatus, oUpdate.HeaderAnnotation, oUpdate.FooterAnnotationStatus, oUpdate.FooterAnnotation, _
                                                                                    oUpdate.ModeratorAddress, oUpdate.ListAddress, _
                                                                                    oUpdate.SubscribeMessageFileStatus, oUpdate.SubscribeMessageFile, oUpdate.UnsubscribeMessageFileStatus, oUpdate.UnsubscribeMessageFile, _
                                                                                    oUpdate.SubjectSuffixStatus, oUpdate.SubjectSuffix, oUpdate.SubjectPrefixStatus, oUpdate.SubjectPrefix, oUpdate.Owner, _
                                                                                    oUpdate.HelpMessageFileStatus, oUpdate.HelpMessageFile, oUpdate.RemovalMessageFileStatus, oUpdate.RemovalMessageFile, oUpdate.ReplyToMode, oUpdate.MaxMessageSize, _
                                                                                    oUpdate.PostingMode, oUpdate.SubScriptionMode, oUpdate.AuthenticationMode, oUpdate.Password, oUpdate.DigestMode, oUpdate.DigestMailbox, oUpdate.DigestAnnotationMode, _
                                                                                    oUpdate.DigestAttachmentMode, _
                                                                                    oUpdate.DigestMessageSeparationMode, _
                                                                                    oUpdate.DigestSchedulingStatus, _
                                                                                    oUpdate.DigestSchedulingMode, _
                                                                                    oUpdate.DigestSchedulingInterval, _
                                                                                    oUpdate.FromAddressMode)

                                            End If
                                        End With
                                    End Using
                                End If
                            End If
                        ' Domain settings follow the same pattern of reading, copying, changing
                        ' one field and writing back, keyed by the "Domain" qualifier.
                        Case "domain"

                            If Not dicParams Is Nothing Then

                                Dim sDomain As String = ""
                                dicParams.TryGetValue("Domain", sDomain)

                                If Not String.IsNullOrEmpty(sDomain) Then

                                    Using DomainWrapper As New Domain
                                        With DomainWrapper
                                            ' The account is blank and the other fields are -1 or
                                            ' blank before GetDomain, so only DomainName
                                            ' identifies the domain.
                                            .AccountName = ""
                                            .DomainName = sDomain
                                            .Status = -1
                                            .DomainRedirectionStatus = -1
                                            .DomainRedirectionHosts = ""
                                            .RetainMode = -1
                                            .PollForMessages = -1
                                            .UpStreamHost = ""
                                            .PollInterval = -1
                                            .AliasMode = -1
                                            .AliasName = ""


                                            If .GetDomain = 1 Then

                                                iResult = 1

                                                ' The clone takes the change, and the wrapper itself
                                                ' is used only to call EditDomain.
                                                Dim oUpdate As Domain = .Clone

                                                'Do the update
                                                Select Case Me.id
                                                    ' Only status, redirection status and redirection
                                                    ' hosts are handled; any other id writes the domain
                                                    ' back unchanged.
                                                    Case "domainStatus"
                                                        oUpdate.Status = Me.value
                                                    Case "domainRedirectionStatus"
                                                        oUpdate.DomainRedirectionStatus = Me.value
                                                    Case "domainRedirectionHosts"
                                                        oUpdate.DomainRedirectionHosts = Me.value
                                                End Select

                                                ' EditDomain receives the qualifier name rather than
                                                ' the clone's DomainName, along with the clone's
                                                ' status, redirection and account values.
                                                iResult = .EditDomain(sDomain, oUpdate.Status, oUpdate.DomainRedirectionStatus, oUpdate.DomainRedirectionHosts, oUpdate.AccountName)

                                            End If

                                        End With
                                    End Using
                                End If
                            End If
                        ' Mailbox settings split into four groups by id: mailbox record fields,
                        ' directory publishing, login fields, and everything else as
                        ' mailbox-scoped system options.
                        Case "mailbox"

                            If Not dicParams Is Nothing Then
                                Dim sPostoffice As String = ""
                                Dim sMailbox As String = ""

                                dicParams.TryGetValue("Postoffice", sPostoffice)
                                dicParams.TryGetValue("Mailbox", sMailbox)

                                ' Unlike the list and domain branches, a missing postoffice or
                                ' mailbox here leaves an explanatory message.
                                If Not String.IsNullOrEmpty(sPostoffice) And Not String.IsNullOrEmpty(sMailbox) Then

                                    ' These four ids edit the mailbox record itself through the
                                    ' Mailbox wrapper.
                                    If Me.id = "mailboxStatus" Or Me.id = "mailboxRedirectionStatus" Or _
                                        Me.id = "mailboxRedirectionAddress" Or Me.id = "mailboxLimit" Then
                                        Using MailboxWrapper As New Mailbox
                                            With MailboxWrapper
                                                .Postoffice = sPostoffice
                                                .MailboxName = sMailbox
                                                ' Limit, redirect address, redirect status and size
                                                ' are primed before GetMailbox, and any nonzero
                                                ' GetMailbox result is taken as found.
                                                .Limit = -1
                                                .RedirectAddress = ""
                                                .RedirectStatus = -1
                                                .Size = -2
                                                If MailboxWrapper.GetMailbox <> 0 Then
                                                    If Me.id = "mailboxStatus" Then
                                                        ' Each EditMailbox call repeats the wrapper's
                                                        ' current fields and puts Me.value in exactly one
                                                        ' position: status here, then limit, redirection
                                                        ' status or redirection address below. CLng converts
                                                        ' the numeric ones.
                                                        iResult = MailboxWrapper.EditMailbox(.Postoffice, .MailboxName, .RedirectAddress, .RedirectStatus, CLng(Me.value), .Limit, .Size)
                                                    ElseIf Me.id = "mailboxLimit" Then
                                                        iResult = MailboxWrapper.EditMailbox(.Postoffice, .MailboxName, .RedirectAddress, .RedirectStatus, .Status, CLng(Me.value), .Size)
                                                    ElseIf Me.id = "mailboxRedirectionStatus" Then
                                                        iResult = MailboxWrapper.EditMailbox(.Postoffice, .MailboxName, .RedirectAddress, CLng(Me.value), .Status, .Limit, .Size)
                                                    ElseIf Me.id = "mailboxRedirectionAddress" Then
                                                        iResult = MailboxWrapper.EditMailbox(.Postoffice, .MailboxName, Me.value, .RedirectStatus, .Status, .Limit, .Size)
                                                    End If

                                                End If
                                            End With
                                        End Using
                                    ElseIf Me.id = "mailboxSize" Then
                                        ' Size cannot be set through this path; the id is
                                        ' recognised but always fails, with no message.
                                        iResult = 0
                                    ElseIf Me.id = "mailboxPublish" Then
                                        ' Publishing uses a separate Mailbox instance with only
                                        ' the postoffice and mailbox name set.
                                        Using ADSetter As New CylaTia.Mailbox
                                            ADSetter.Postoffice = sPostoffice
                                            ADSetter.MailboxName = sMailbox
                                            iResult = 0
                                            ' A value of 1 adds the mailbox to the directory when
                                            ' it is not already published, and any other value
                                            ' removes it.
                                            If Me.value = 1 Then
                                                If Not ADSetter.PublishedToDirectory Then
                                                    iResult = ADSetter.AddToDirectory()
                                                End If
                                            Else
                                                iResult = ADSetter.RemoveFromDirectory()
                                            End If
                                        End Using
                                    ElseIf Me.id = "mailboxPassword" Or Me.id = "mailboxRights" Or Me.id = "mailboxLoginStatus" Then

                                        ' Password, rights and login status belong to the login
                                        ' record, which is found by the fully qualified login id
                                        ' built from the mailbox and postoffice.
                                        Using LoginWrapper As New Login
                                            With LoginWrapper
                                                .Account = sPostoffice
                                                .LastAttempt = -1
                                                .LastSuccessfulLogin = -1
                                                .LoginAttempts = -1
                                                .Password = ""
                                                .Rights = ""
                                                .Status = -1
                                                .UserName = Mailbox.FullyQualifiedLoginID(sMailbox, sPostoffice)

                                                ' GetLogin must return 1 before anything is edited;
                                                ' any other result falls through as the method's
                                                ' result.
                                                iResult = .GetLogin()

                                                If iResult = 1 Then
                                                    ' As with mailboxes, EditLogin receives the current
                                                    ' login fields with Me.value in one position: the
                                                    ' password, the rights or the status.
                                                    If Me.id = "mailboxPassword" Then
                                                        iResult = LoginWrapper.EditLogin(.UserName, .Status, Me.value, .Account, .Description, .LoginAttempts, .LastAttempt, .LastSuccessfulLogin, .Rights)
                                                    ElseIf Me.id = "mailboxRights" Then
                                                        iResult = LoginWrapper.EditLogin(.UserName, .Status, .Password, .Account, .Description, .LoginAttempts, .LastAttempt, .LastSuccessfulLogin, Me.value)
                                                    ElseIf Me.id = "mailboxLoginStatus" Then
                                                        iResult = LoginWrapper.EditLogin(.UserName, Me.value, .Password, .Account, .Description, .LoginAttempts, .LastAttempt, .LastSuccessfulLogin, .Rights)
                                                    End If
                                                    ' A failed edit jumps straight to Complete, and
                                                    ' leaving the Using block this way still disposes
                                                    ' the wrapper.
                                                    If iResult <> 1 Then
                                                        GoTo Complete
                                                    End If
                                                End If

                                            End With
                                        End Using
                                    Else

                                        ' Any other mailbox id becomes a system option in mailbox
                                        ' scope, addressed as the postoffice and mailbox joined by
                                        ' a slash, for example "Sales/box1".
                                        iResult = SystemOption.SetSystemOption(SystemOptionScope.Mailbox, sPostoffice + "/" + sMailbox, Me.keyname, Me.value, "")

                                        ' This message leaves out the API result, unlike the
                                        ' global branch.
                                        If iResult = 0 Then
                                            sError = "Set mailbox option failed for: " + Me.keyname

                                            Dim p2 As IPrincipal = System.Threading.Thread.CurrentPrincipal

                                            If Not p2 Is Nothing Then
                                                sError = sError + " as " + p2.Identity.Name
                                            End If

                                        End If
                                    End If
                                Else
                                    ' A dictionary without both qualifiers fails with a message
                                    ' saying so.
                                    sError = "Set mailbox option failed for: " + Me.keyname
                                    sError = sError + ". No postoffice / mailbox supplied"
                                    iResult = 0
                                End If

                            Else
                                ' With no dictionary at all, the message reports that no
                                ' qualifiers were supplied.
                                sError = "Set mailbox option failed for: " + Me.keyname
                                sError = sError + ". No qualifiers supplied"
                                iResult = 0

                            End If
                            
                        ' Postoffice settings mirror the global branch for the Geo-Login keys,
                        ' then either toggle the postoffice's enabled status or store a
                        ' postoffice-scoped system option.
                        Case "postoffice"

                            If Me.keyname = "Geo-Login-Restriction" Then
                                iResult = SetGeoRestriction(dicParams, 1)
                            ElseIf Me.keyname = "Geo-Login-RestrictionType" Then
                                ' Not Implented, included as per controls
                                iResult = 1
                            Else
                                If Not dicParams Is Nothing Then

                                    Dim sPostoffice As String = ""

                                    dicParams.TryGetValue("Postoffice", sPostoffice)

                                    If Not String.IsNullOrEmpty(sPostoffice) Then

                                        If Me.id = "poEnabled" Then
                                            ' poEnabled edits the postoffice record, and the
                                            ' postoffice name serves as both Name and Account.
                                            Using PostOfficeWrapper As New Postoffice
                                                With PostOfficeWrapper
                                                    .Account = sPostoffice
                                                    .Name = sPostoffice
                                                    .Status = -1
                                                    ' Any nonzero GetPostoffice result counts as found,
                                                    ' and EditPostoffice then receives Me.value
                                                    ' converted to Long as the new status.
                                                    If .GetPostoffice <> 0 Then
                                                        iResult = .EditPostoffice(.Name, CLng(Me.value), .Account)
                                                    End If
                                                End With

                                            End Using
                                        Else
                                            ' Other keys are stored as system options scoped to
                                            ' the named postoffice.
                                            iResult = SystemOption.SetSystemOption(SystemOptionScope.Postoffice, sPostoffice, Me.keyname, Me.value, "")

                                            If iResult = 0 Then
                                                sError = "Set postoffice option failed for: " + Me.keyname

                                                Dim p2 As IPrincipal = System.Threading.Thread.CurrentPrincipal

                                                If Not p2 Is Nothing Then
                                                    sError = sError + " as " + p2.Identity.Name
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' A missing postoffice qualifier fails without a message.
                                        iResult = 0
                                    End If
                                End If
                            End If
                        ' Footer status switches the text and HTML footer annotations together, so
                        ' the two formats stay in step.
                        Case "pofooterstatus"
                            Dim sPostoffice As String = ""

                            If Not dicParams Is Nothing Then
                                dicParams.TryGetValue("Postoffice", sPostoffice)
                            End If

                            If Not String.IsNullOrEmpty(sPostoffice) Then
                                ' Only the exact text "1" enables; any other value, including "0"
                                ' or "true", disables.
                                If Me.value = "1" Then
                                    Annotation.EnableAnnotation(sPostoffice, "FOOTER.TXT")
                                    Annotation.EnableAnnotation(sPostoffice, "FOOTER.HTM")
                                Else
                                    Annotation.DisableAnnotation(sPostoffice, "FOOTER.TXT")
                                    Annotation.DisableAnnotation(sPostoffice, "FOOTER.HTM")
                                End If
                                iResult = 1
                            Else
                                ' Without a postoffice nothing is changed and the setting fails.
                                iResult = 0
                            End If

                        ' Footer content is saved to the text or HTML annotation file, chosen by
                        ' keyname.
                        Case "footer"
                            Dim sPostoffice As String = ""

                            If Not dicParams Is Nothing Then
                                dicParams.TryGetValue("Postoffice", sPostoffice)
                            End If

                            Dim Filename As String = "FOOTER"

                            ' The enabled state of FOOTER.TXT alone decides the filename for both
                            ' formats. When it is disabled, the content goes to a name prefixed
                            ' with an underscore, for example "_FOOTER.HTM".
                            If Not Annotation.AnnotationIsEnabled(sPostoffice, Filename & ".TXT") Then
                                Filename = "_" + Filename
                            End If

                            If Me.keyname = "Footer HTML" Then
                                sComment = Annotation.SaveAnnotation(sPostoffice, Filename & ".HTM", Me.value)
                            ElseIf Me.keyname = "Footer Text" Then
                                sComment = Annotation.SaveAnnotation(sPostoffice, Filename & ".TXT", Me.value)
                            End If
                            ' Success is reported whatever SaveAnnotation returns, and also when
                            ' keyname matches neither footer key.
                            iResult = 1
                        Case "SMTPAuthProtocolEnabler"

                            ' This handler is used for the common case where the
                            ' key = CRAM-MD5 or PLAIN
                            ' and
                            ' value = 1 (true) or 0 (false)
                            ' and the targets to be set are both the SMTP Protocol Enabler AND the Antispam Authentication Control

                            SetSMTPProtocolEnabled(Me.keyname, IIf(Me.value = "1", True, False))

                            ' Besides the protocol enabler, only CRAM-MD5 and PLAIN also update
                            ' their matching authentication control; any other key changes the
                            ' protocol enabler alone.
                            If keyname = "CRAM-MD5" Then
                                SetCRAMMD5Enabled(IIf(Me.value = "1", True, False), "")
                            ElseIf keyname = "PLAIN" Then
                                SetPlainEnabled(IIf(Me.value = "1", True, False), "")
                            End If

                            ' The helpers' outcomes are not checked, so this branch always reports
                            ' success.
                            iResult = 1

                        Case "SMTPLocalAuthSettingHandler"

                            ' This handler is used for the special case where
                            ' key = Local $ &gt; &gt;smtpdEmulateAuthentication
                            ' by SMTP Enabler allowing local delivery with or without SMTP authentication
                            ' and
                            ' value = 1 (true) or 0 (false)
                            ' and targeting the Antispam Authentication Control directly

                            Dim smtpdEmulateAuthentication As Integer = 0

                            ' A value that CInt cannot convert falls back to 0, so the control is
                            ' still set, to 0, instead of the method throwing.
                            Try
                                smtpdEmulateAuthentication = CInt(Me.value)
                            Catch ex As Exception
                                smtpdEmulateAuthentication = 0
                                sError = "Exception setting control via SMTPLocalAuthSettingHandler"
                            End Try

                            SetForceAuthenticationForLocalDelivery(smtpdEmulateAuthentication, "")

                            ' iResult is 1 here in every case, so the message set in the Catch is
                            ' not copied to ErrorString.
                            iResult = 1

                        ' An unrecognised technique leaves iResult at 0 and reports "unknown
                        ' source".
                        Case Else
                            sError = "unknown source"
                    End Select

                End If

            Else
                ' A setting with no source fails without any expansion, normalisation or
                ' validation.
                sError = "no source supplied"
            End If

' Every branch ends here, including the GoTo from the login edit.
Complete:

            ' ErrorString is written only on failure, so a successful call leaves any earlier
            ' message in place.
            If iResult = 0 Then
                Me.ErrorString = sError
            End If

            ' Any nonzero code counts as success, for example 1 from a helper or a nonzero
            ' SetSystemOption result.
            Return Not iResult = 0
        End Function

        ''' <summary>
        ''' Joins each pair's sValue in list order, placing the delimiter (a comma by default) only
        ''' between items, and returns an empty string for an empty list.
        ''' </summary>
        Public Function SerializeValueList(ByVal oList As Generic.List(Of SettingKeyValuePair), Optional ByVal Delimiter As String = ",") As String
            Dim sWork As String = ""

            For Each oItem As SettingKeyValuePair In oList
                ' The separator test looks at the text built so far, not at the item position, so
                ' leading empty values add no delimiter: values "", "a", "b" give "a,b", while
                ' "a", "", "b" give "a,,b".
                If Not String.IsNullOrEmpty(sWork) Then
                    sWork += Delimiter
                End If

                sWork += oItem.sValue
            Next

            Return sWork

        End Function

    End Class

End Class
End Namespace
