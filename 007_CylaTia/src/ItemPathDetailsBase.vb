Imports System.Collections.Generic
Imports System.Linq

Public Class ItemPathDetailsBase

    Public Shared Function RelativePathToRelativeDirectory(ByVal sRelativePath As String) As String

        If Not (String.IsNullOrEmpty(sRelativePath)) Then

            Return (sRelativePath.Replace("/", "\"))

        End If

        Return (String.Empty)

    End Function

    Public Function GetRelativeDirectory() As String

        Return (RelativePathToRelativeDirectory(RelativePath))

    End Function

    Public Postoffice As String
    Public Mailbox As String
    Public RelativePath As String
    Public FileName As String
    Public Scheme As String = ""

    Public FolderMappingScheme As FolderMappingSchemeType

    Sub New(ByVal sRelativePath As String, MailboxName As String, Postoffice As String)

        RelativePath = sRelativePath
        Me.Mailbox = MailboxName
        Me.Postoffice = Postoffice

    End Sub

    Public Shared Function ParseParams(ByVal sIn As String, Params() As Char, Optional bAddFirstBase As Boolean = True, Optional bIsItem As Boolean = True) As Dictionary(Of Char, String)

        Try
            Dim oDictionary As New Dictionary(Of Char, String)
            Dim iIndex As Int16 = 0
            Dim iNextIndex As Int16 = 0

            iNextIndex = 0
            iIndex = 0
            Do
                iIndex = iNextIndex
                If iIndex < sIn.Length - 1 Then
                    Dim iIndexStartPosition As Integer = iIndex + 1
                    If iIndex = 0 Then
                        'Check for the existence of a "." in the name.  If it's there, jump the start index to that position
                        'so that we don't find any 'parameters' earlier in the string
                        If bIsItem Then
                            iIndexStartPosition = Math.Max(sIn.LastIndexOf("."), iIndexStartPosition)

                        End If
                    End If
                    iNextIndex = CShort(sIn.IndexOfAny(Params, iIndexStartPosition))
                Else
                    iNextIndex = -1
                End If

                If bAddFirstBase Then
                    If oDictionary.Count = 0 Then
                        If iNextIndex >= 0 Then
                            oDictionary.Add("", sIn.Substring(0, iNextIndex))
                        Else
                            oDictionary.Add("", sIn)
                        End If

                    End If
                End If
                If iIndex > 0 Then
                    If iNextIndex < 0 Then
                        If iIndex >= 0 Then
                            oDictionary.Add(sIn(iIndex), sIn.Substring(iIndex + 1))
                        End If
                        Exit Do
                    End If
                    oDictionary.Add(sIn(iIndex), sIn.Substring(iIndex + 1, iNextIndex - iIndex - 1))
                End If
            Loop While iNextIndex > 0

            Return oDictionary

        Catch ex As Exception

            Return Nothing

        End Try
    End Function

    Public Function GetURI() As String
        Dim sPath As String = RelativePath.Replace("\", "/")
        Return "SF:" & Postoffice & "/" & Mailbox & IIf(sPath.StartsWith("/"), sPath, sPath.Insert(0, "/"))
    End Function

    Public Function GetFolderMappingScheme(ByVal sEncodedPath As String) As FolderMappingSchemeType

        Dim oPathParser As FolderMappingSchemeType = FolderMappingSchemeType.Unknown

        If sEncodedPath.ToLowerInvariant().StartsWith("uid:") Then
            Scheme = "UID"
            oPathParser = FolderMappingSchemeType.Persistent
        ElseIf sEncodedPath.ToUpperInvariant().StartsWith("SF:") Then
            Scheme = "SF"
            oPathParser = FolderMappingSchemeType.Embedded
        Else

            Scheme = ""
            oPathParser = FolderMappingSchemeType.Unknown
        End If

        Return oPathParser
    End Function

    Public Shared Function SecurePath(ByVal Path As String, Optional ByVal ReplaceParentPath As Boolean = True, Optional ByVal ReplacePathDelimiter As Boolean = True) As String

        Return SessionValidation.SecurePath(Path, ReplaceParentPath, ReplacePathDelimiter)

    End Function


    Sub New()

    End Sub

    Public Sub New(sDecodedFolderId As String)
        ParseURI(sDecodedFolderId)

    End Sub

    Public Enum FolderMappingSchemeType
        Unknown
        Embedded

        Persistent
    End Enum

    Public Function ParseResource(ByVal sResourceID As String, ByVal sMailbox As String, ByVal sPostoffice As String, Optional sDefaultFolder As String = "") As Boolean

        If Not String.IsNullOrEmpty(sResourceID) Then

            If sResourceID.ToUpperInvariant().StartsWith("SF:") Then

                ParseURI(sResourceID)

            ElseIf (sResourceID.StartsWith("/") Or sResourceID.StartsWith("\")) Then

                Postoffice = sPostoffice
                Me.Mailbox = sMailbox
                RelativePath = SecurePath(sResourceID, True, False)

            Else

                Postoffice = sPostoffice
                Me.Mailbox = sMailbox
                RelativePath = sDefaultFolder

            End If
        Else

            Postoffice = sPostoffice
            Me.Mailbox = sMailbox
            RelativePath = sDefaultFolder

        End If

        If String.IsNullOrEmpty(RelativePath) Then
            RelativePath = sDefaultFolder
        End If

    End Function

    Public Function ParseURI(ByVal sDecodedFolderId As String) As Boolean

        'Default to success
        Dim bSuccess As Boolean = True

        'Gets the folder mapping scheme
        FolderMappingScheme = GetFolderMappingScheme(sDecodedFolderId)

        Dim sPath As String = ""
        Dim x As Integer
        sDecodedFolderId = sDecodedFolderId.Replace("\", "/")
        x = sDecodedFolderId.IndexOf("/")

        If x > 0 Then
            'If the folder is not the first element in the id

            'Strip out the scheme and get the postoffice
            Postoffice = sDecodedFolderId.Substring(Scheme.Length + 1, x - (Scheme.Length + 1))

            'Get the mailbox
            'Get the part of the path after "SF:postoffice/" and find the next path delimiter
            Dim y As Integer = sDecodedFolderId.IndexOf("/", x + 1)

            If y > 0 Then
                'If we found the separator, separate the mailbox and path
                sPath = sDecodedFolderId.Substring(y)

                Mailbox = sDecodedFolderId.Substring(x + 1, y - x - 1)

            Else

                'Init default mailbox
                Me.Mailbox = ""

                'We've already separated the postoffice and mailbox, so there's no more path
                'in the id
                sPath = ""
            End If

            '
            'We've already extracted the scheme, postoffice and maybe the mailbox
            '
            FileName = ""
            Dim z As Integer = sPath.LastIndexOf("/")
            If z > 0 Then

                Dim f As Integer = sPath.LastIndexOf(".")
                If f > 0 Then
                    RelativePath = sPath.Substring(0, z)
                    FileName = sPath.Substring(z + 1)
                Else
                    RelativePath = sPath
                End If

                Mailbox = SecurePath(Mailbox)
                Postoffice = SecurePath(Postoffice)
                RelativePath = SecurePath(RelativePath, True, False)
                FileName = SecurePath(FileName)

            Else

                'The remainder of the path is the relative path, but the item name part 
                'is not present
                'Assume that the path given is the relative path
                RelativePath = sPath

                Mailbox = SecurePath(Mailbox)
                Postoffice = SecurePath(Postoffice)
                RelativePath = SecurePath(RelativePath, True, False)

            End If
            '
            'End secure handling
            '

            If RelativePath.StartsWith("/$") Then
                RelativePath = RelativePath.Substring(1)

            End If

        Else

            If (sDecodedFolderId.Contains("@")) Then

                Dim sparts As String() = sDecodedFolderId.Split(New Char() {"@"c})
                If (sparts.Length() >= 2) Then
                    Mailbox = SecurePath(sparts(0), True, True)
                    Postoffice = SecurePath(sparts(1), True, True)
                End If

                RelativePath = ""

            ElseIf (x = 0) Then

                'The id starts with the path
                'This is reall a special case of ambiguous address specification
                'Assume that the mailbox should be the default
                RelativePath = SecurePath(sDecodedFolderId, True, False)

            Else

                'Something's wrong, as there are no '\SF:postoffice' or '\mailbox\', or path components 
                'in the id
                RelativePath = ""

            End If

        End If

        Return bSuccess


    End Function

End Class
