' Adds small data holders and helper checks to the partial MailMessage class. The nested result
' classes carry per-item details and a status code for move and copy operations, MessageParse
' groups reader, writer and per-line flags into one object, and AttachmentDetails pairs file names
' with a content type. The methods scan the stored message file's header block, resolve the To, CC
' and BCC lists into one shared pair of result strings, cache the postoffice root path, and reject
' path-like values in folder and message identifiers.
Imports CylaTia.MIME
Imports System.Web.HttpUtility
Imports CylaTia.Administration

Namespace Messages

    Partial Public Class MailMessage
        Inherits MIMEMessage

        Class ItemInfo
            Public ItemId As String
            Public Flags As String
            Public ItemClass As String
            Public [Status] As Integer
        End Class
        Class MoveItemsResult
            Public [Status] As Integer
            Public Items As ItemInfo()

            ''' <summary>
            ''' Status starts at 0 for each new result; CopyItemsResult does the same.
            ''' </summary>
            Public Sub New()
                [Status] = 0
            End Sub
        End Class
        Class CopyItemsResult
            Public [Status] As Integer
            Public Items As ItemInfo()

            Public Sub New()
                [Status] = 0
            End Sub
        End Class
        ''' <summary>
        ''' Bundles the input reader, output writer, current and previous line, and flags about
        ''' content type, attachment, encoding and MIME boundary, so one object holds all the state
        ''' of a pass over a message.
        ''' </summary>
        Private Class MessageParse
            Public lHeaderCount As Long
            Public oInFile As System.IO.StreamReader
            Public MessageLine As String
            Public bHasContentType As Boolean
            Public oOutFile As System.IO.StreamWriter
            Public bIsAttachment As Boolean = False
            Public sContentDescription As String = ""
            Public sContentType As String = ""
            Public bHasMIMEType As Boolean
            Public bConvertToText As Boolean
            Public sLastLine As String
            Public sContentTypeName As String = ""
            Public BoundaryFound As Boolean
            Public NewMIMEBoundary As String
            Public bRemoveAlternate As Boolean
            Public sMessageEncoding As String = ""
            Public sContentDisposition As String = ""
            Public sPos As Long
        End Class
        Public Class AttachmentDetails
            Public FileName As String
            Public DisplayFilename As String
            Public ContentType As String

            Public Sub New(ByVal sFileName As String, ByVal sDisplayFilename As String, ByVal sContentType As String)
                FileName = sFileName
                DisplayFilename = sDisplayFilename
                ContentType = sContentType
            End Sub
        End Class

        ''' <summary>
        ''' Reads the message file from the start and stops at the first empty line, which ends the
        ''' header block, so body lines are never tested. The match is a case-insensitive prefix
        ''' test, so "To" also matches any line beginning with those letters, such as a longer
        ''' header name. Any exception, such as a missing file, gives False.
        ''' </summary>
        Public Function HeaderItemExists(ByVal sHeaderItem As String) As Boolean
            ' This function checks if a given header item exists in the message header
            ' for example Sender, From, Subject, To, Bcc.
            Dim sMessageFilename As String = GetMessageFilePath()
            Dim SR As System.IO.StreamReader
            Dim s As String

            Try
                SR = New System.IO.StreamReader(sMessageFilename)
                s = ""
                HeaderItemExists = False

                While SR.Peek <> -1
                    s = SR.ReadLine
                    If String.IsNullOrEmpty(s) Then Exit While
                    If s.StartsWith(sHeaderItem, StringComparison.CurrentCultureIgnoreCase) Then
                        HeaderItemExists = True
                        Exit While
                    End If
                End While

                SR.Close()

            Catch ex As Exception
                HeaderItemExists = False
            End Try

        End Function
        ''' <summary>
        ''' Both result strings are cleared first and then passed to all three calls, so the To, CC
        ''' and BCC results build up in the same pair. Because And does not short-circuit, every
        ''' list is resolved even after one fails, and the result is True only when all three
        ''' succeed.
        ''' </summary>
        Public Function ResolveRecipients(Optional ByVal boolExpandGroups As Boolean = False) As Boolean
            ResolvedRecipients = ""
            UnResolvedRecipients = ""

            Return ResolveAddressList(Trim(ToRecipients), ResolvedRecipients, UnResolvedRecipients, boolExpandGroups, 0L, True) And _
                ResolveAddressList(Trim(CCRecipients), ResolvedRecipients, UnResolvedRecipients, boolExpandGroups, 0L, True) And _
                ResolveAddressList(Trim(BCCRecipients), ResolvedRecipients, UnResolvedRecipients, boolExpandGroups, 0L, True)
        End Function

        ''' <summary>
        ''' Caches the root: the first call looks it up through Common.GetPostofficeRoot and stores
        ''' it, and later calls reuse it while it is non-empty. Len gives 0 for Nothing, so an unset
        ''' value also triggers the lookup.
        ''' </summary>
        Public Function GetPostofficeRootPath() As String
            ' Returns the postoffice root file path with trailing slash
            If Len(PostofficeRootPath) > 0 Then
                Return PostofficeRootPath
            Else
                PostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
                Return PostofficeRootPath
            End If
        End Function
        ''' <summary>
        ''' Returns False at the first failed check. A Nothing MessageID skips its checks, and a
        ''' non-empty MessageID must also contain no slash of either kind and must not start with a
        ''' dot.
        ''' </summary>
        Public Function ValidFolderNames() As Boolean
            ' This is a security check.  It iterates through the folder names
            ' and insures they don't contain invalid data
            If Not ValidFolderName(Postoffice) Then Return False 'security breach
            If Not ValidFolderName(UserName) Then Return False 'security breach
            If Not ValidFolderName(Me.RelativeFolderPathEncoded) Then Return False 'security breach
            If Me.MessageID IsNot Nothing AndAlso Not ValidFolderName(MessageID) Then Return False 'security breach

            If Me.MessageID IsNot Nothing AndAlso MessageID.Length > 0 Then
                If MessageID.Contains("\") = True Then
                    Return False
                End If
                If MessageID.Contains("/") = True Then
                    Return False
                End If
                If MessageID.StartsWith(".") = True Then
                    Return False
                End If
            End If

            Return True 'valid
        End Function
        ''' <summary>
        ''' Empty input passes. Spaces are removed and forward slashes become backslashes before
        ''' checking. A colon at index 1 rejects drive paths such as "C:x". For example, "a / .. /b"
        ''' becomes "a\..\b", whose ".." segment is all dots and at least two long, so False; a
        ''' single "." segment is allowed.
        ''' </summary>
        Public Shared Function ValidFolderName(ByVal sFolderName As String) As Boolean
            'This function checks to insure that a javascript string cannot
            ' Move a template out to a higher level
            Dim sString As String = sFolderName
            Dim lPos As Int32

            If Len(sString) = 0 Then Return True

            sString = Replace(sString, " ", "")

            sString = Replace(sString, "/", "\")
            lPos = sString.IndexOf(":")

            If lPos = 1 Then
                Return False
            End If

            If sString = ".." Then Return False

            ' Network share paths are not allowed
            If sString.StartsWith("\\") Then Return False

            ' Check every path segment for a parent folder reference
            For Each sSegment As String In sString.Split("\"c)
                If sSegment.Length >= 2 AndAlso sSegment.Trim("."c).Length = 0 Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Reads and writes RelativeFolderPathEncoded directly with no conversion, so both names
        ''' share one value.
        ''' </summary>
        Property RelativeFolderPath() As String
            Get
                Return RelativeFolderPathEncoded
            End Get
            Set(ByVal Value As String)
                RelativeFolderPathEncoded = Value
            End Set
        End Property

    End Class
End Namespace
