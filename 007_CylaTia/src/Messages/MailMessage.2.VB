Imports System
Imports System.Web
Imports System.IO
Imports PriraTo.Encoder
Imports System.Text
Imports PriraTo.FileSystem
Imports CylaTia.Administration
Imports Microsoft.VisualBasic.FileIO

Namespace Messages
Partial Public Class MailMessage
    Inherits CylaTia.MIME.MIMEMessage

#Region " Properties "

#End Region

#Region " Webmail Events "

    Private Function Event_SendMessage(Optional ByVal SendData As String = "") As Long
        On Error Resume Next

        Dim sValue As String

        sValue = SystemOption.GetSystemOption(CType(Configuration.Schemas.OptionsScope.SystemGlobal, String), Me.Postoffice & "/" & Me.UserName, CType("WebMail-Event_SendMessage_Status", String), "", "", Nothing)
        If (sValue = "1") Then
            sValue = SystemOption.GetSystemOption(CType(Configuration.Schemas.OptionsScope.SystemGlobal, String), Me.Postoffice & "/" & Me.UserName, CType("WebMail-Event_SendMessage", String), "", "", Nothing)
            sValue = Replace(sValue, "%ME_USERNAME%", Replace(Me.UserName, """", ""))
            sValue = Replace(sValue, "%ME_CONNECTOR%", "SF")
            sValue = Replace(sValue, "%ME_ACCOUNT%", Replace(Me.Postoffice, """", ""))
            sValue = Replace(sValue, "%ME_MESSAGEID%", Replace(Me.MessageID, """", ""))

            Shell(sValue, AppWinStyle.NormalNoFocus, False)

        End If

    End Function

    Public Function GetHeaderField(ByVal HeaderTag As String) As String
        Dim iPosn As Integer
        Dim iEndPosn As Integer
        GetHeaderField = ""

        Try

            iPosn = InStr(1, MessageHeader, HeaderTag & ": ", CompareMethod.Text)
            If (iPosn > 0) Then
                iPosn = iPosn + Len(HeaderTag & ": ")

                iEndPosn = InStr(iPosn, MessageHeader, vbCrLf, CompareMethod.Text)
                If (iEndPosn >= iPosn) Then
                    GetHeaderField = Mid(MessageHeader, iPosn, iEndPosn - iPosn)
                End If
            End If
        Catch ex As Exception
        End Try

    End Function

    Private Function GetOutboundMessageCharset(ByRef sContent As String, Optional ByVal UserDefinedCharset As String = "") As String
        Dim sCharset As String = "UTF-8"
        Dim byInput As Byte()

        Try
            If ComposeCharset = "" Then
                Select Case RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options", "Charset Encoding Mode", 0, "")
                    Case 0 'Automatic use UTF8
                        If Not String.IsNullOrEmpty(sContent) Then
                            Dim currentEncoding As Encoding = Encoding.GetEncoding("UTF-8")
                            Dim userEncoding As Encoding
                            Try
                                userEncoding = Encoding.GetEncoding(UserDefinedCharset)
                            Catch ex As Exception
                                userEncoding = Encoding.GetEncoding("UTF-8")
                            End Try

                            byInput = System.Text.Encoding.UTF8.GetBytes(sContent)
                            Dim result As Byte() = Encoding.Convert(currentEncoding, userEncoding, byInput)
                            If result IsNot Nothing Then
                                sContent = userEncoding.GetString(result)
                                Return UserDefinedCharset
                            End If
                        End If
                        Return "UTF-8"
                    Case Else
                        'content charset not defined so that no explicit encoding is done
                        If PriraTo.TransferEncoding.StringNeedsEncoding(sContent) = False Then
                            'no charset explicitly set and no encoding done
                            sCharset = "ISO-8859-1"
                        End If
                        Return sCharset
                End Select
            Else
                Return ComposeCharset
            End If
        Catch ex As Exception
            LogAction(Events.WebMailError, "ERROR", "SYSTEM", "NONE", "GetOutboundMessageCharset:: Not able to use user charset " & UserDefinedCharset & " (" & Err.Number & ") " & Err.Description, 0, 0)

            'content charset not defined so that no explicit encoding is done
            If PriraTo.TransferEncoding.StringNeedsEncoding(sContent) = False Then
                'no charset explicitly set and no encoding done
                sCharset = "ISO-8859-1"
            End If
            Return sCharset
        End Try

    End Function

    Private Function GetMailboxCharset() As String
        Dim oMailbox As New Mailbox
        GetMailboxCharset = ""

        oMailbox.Postoffice = Postoffice
        oMailbox.MailboxName = UserName
        GetMailboxCharset = oMailbox.GetCharset()
        oMailbox = Nothing
    End Function

    Private Function UpdateMessageDetails(ByVal MessageInputFileName As String, Optional ByVal bQuotedPrintableEncode As Boolean = True, _
                                          Optional ByVal bComposeBodyIsHTML As Boolean = True, Optional ByVal MIMEFormat As Long = 0) As Integer


        If UseMIMELibrary Then
            'completely separate out this function to handle using the MIME library
            If UpdateMessageDetails_MIME(MessageInputFileName, bQuotedPrintableEncode, bComposeBodyIsHTML, MIMEFormat) = 0 Then
                UpdateMessageDetails = 0
            Else
                UpdateMessageDetails = 1
            End If
        Else
            UpdateMessageDetails = UpdateMessageDetails_Legacy(MessageInputFileName, bQuotedPrintableEncode)
        End If
    End Function

    Private Function UpdateMessageDetails_MIME(ByVal MessageInputFileName As String, Optional ByVal bQuotedPrintableEncode As Boolean = True, Optional ByVal bComposeBodyIsHTML As Boolean = True, Optional ByVal MIMEFormat As Long = 0) As Integer
        Dim sCharset As String
        Dim sFullDate As String

        sCharset = GetMailboxCharset()

        'update the body / the subject

        If Me.Body Is Nothing Then
            Me.Body = ""
        End If

        If (Not IsLoaded()) Then
            Load(New DirectoryInfo(MessageInputFileName), True, False)
        End If

        If (IsLoaded()) Then
            Try
                'Remove recipients, then add them prior to saving
                ClearRecipients()
                If Not String.IsNullOrEmpty(FromRecipients) Then
                    If FromRecipient Is Nothing Then
                        FromRecipient = New CylaTia.MIME.Recipient(FromRecipients)
                    Else
                        FromRecipient.Resolve(FromRecipients)
                    End If
                    If FromRecipient IsNot Nothing AndAlso Len(Trim(FromRecipientsAlias)) > 0 Then
                        FromRecipient.DisplayName = FromRecipientsAlias
                    End If
                End If
                SetRecipients(ToRecipients, CCRecipients, BCCRecipients)

                'MIME wise, set the various parts of the MIME message
                'This does not save the message yet

                If Me.Sensitivity <> 0 Then
                    Me.SetHeaderValue("X-Sensitivity", CStr(Me.Sensitivity), True, Nothing, "utf-8")
                End If

                Dim sOutboundBody As String = Me.Body
                Dim sOutboundCharset As String
                sOutboundCharset = GetOutboundMessageCharset(sOutboundBody, sCharset)
                If bComposeBodyIsHTML Then
                    Me.SetBodyHTML(Me.Body, True, sOutboundCharset)
                Else
                    Me.SetBodyText(Me.Body, True, sOutboundCharset)
                End If

                Dim sOutboundSubject As String = Subject
                Dim sOutboundSubjectCharset As String = GetOutboundMessageCharset(sOutboundSubject, sCharset)
                MyBase.SetSubject(sOutboundSubject, sOutboundSubjectCharset)

                sFullDate = Common.FormatUserMailTime(Now(), UserName, Postoffice, CStr(TimezoneOffset))
                Me.SetHeaderValue("Date", sFullDate, True, Nothing, "utf-8")

                UpdateMessageDetails_MIME = CInt(Save(New DirectoryInfo(MessageInputFileName), False, MIMEFormat))
            Catch
                UpdateMessageDetails_MIME = 0
            End Try
        Else
            UpdateMessageDetails_MIME = 0
        End If

    End Function

#End Region

    ''' <summary>
    ''' Writes the compose fields into the message file through the MIME library; 1 on success, 0 on
    ''' failure, as the dispatch above reports.
    ''' </summary>
    Private Function UpdateMessageDetails_Legacy(ByVal MessageInputFileName As String, Optional ByVal bQuotedPrintableEncode As Boolean = True) As Integer
        Return If(UpdateMessageDetails_MIME(MessageInputFileName, bQuotedPrintableEncode) = 0, 0, 1)
    End Function

End Class
End Namespace
