' Wraps the store's folder calls around a set of public fields that act as both input and output.
' Each folder method packs ParentFolderPath, FolderName and FolderSize into an IFOLDERTYPE
' structure through CString, passes it to a module routine, and copies the structure back through
' NonCString. The fields therefore hold whatever that routine left there, so a FindNextFolder call
' starts from the values the previous find wrote. GetFolderRoot and GetPhysicalPath build file
' system paths from postoffice settings and the Host field.
Imports CylaTia.Administration

Public Class StoreFolders
    ''' <summary>
    ''' Selects the subfolder GetFolderRoot appends; any value other than PubRoot gives the MAILROOT
    ''' suffix.
    ''' </summary>
    Enum FolderRootType
        MailRoot
        PubRoot
    End Enum
    Public ParentFolderPath As String
    Public FolderName As String
    Public FolderSize As Integer
    Public Host As String

    ''' <summary>
    ''' Returns modStore.SetCurrentHost's result for the Host field; the folder routines below are
    ''' not passed Host themselves.
    ''' </summary>
    Public Function SetHost() As Integer
        Return modStore.SetCurrentHost(Host)
    End Function

    ''' <summary>
    ''' Returns FolderFindFirst's result code; afterwards the fields hold what the routine wrote
    ''' into the structure, not the values sent.
    ''' </summary>
    Public Function FindFirstFolder() As Integer
        Dim FolderStruct As IFOLDERTYPE
        FolderStruct.ParentFolderPath = CString(ParentFolderPath)
        FolderStruct.FolderName = CString(FolderName)
        FolderStruct.FolderSize = FolderSize

        FindFirstFolder = FolderFindFirst(FolderStruct)

        ParentFolderPath = NonCString(FolderStruct.ParentFolderPath)
        FolderName = NonCString(FolderStruct.FolderName)
        FolderSize = FolderStruct.FolderSize
    End Function

    ''' <summary>
    ''' Sends the current field values, normally those left by the previous find, and reloads the
    ''' fields from the structure afterwards.
    ''' </summary>
    Public Function FindNextFolder() As Integer
        Dim FolderStruct As IFOLDERTYPE
        FolderStruct.ParentFolderPath = CString(ParentFolderPath)
        FolderStruct.FolderName = CString(FolderName)
        FolderStruct.FolderSize = FolderSize

        FindNextFolder = FolderFindNext(FolderStruct)

        ParentFolderPath = NonCString(FolderStruct.ParentFolderPath)
        FolderName = NonCString(FolderStruct.FolderName)
        FolderSize = FolderStruct.FolderSize
    End Function

    ''' <summary>
    ''' Uses the same pack, call and copy-back sequence, so any value FolderAdd writes into the
    ''' structure replaces the field.
    ''' </summary>
    Public Function AddFolder() As Integer
        Dim FolderStruct As IFOLDERTYPE
        FolderStruct.ParentFolderPath = CString(ParentFolderPath)
        FolderStruct.FolderName = CString(FolderName)
        FolderStruct.FolderSize = FolderSize

        AddFolder = FolderAdd(FolderStruct)

        ParentFolderPath = NonCString(FolderStruct.ParentFolderPath)
        FolderName = NonCString(FolderStruct.FolderName)
        FolderSize = FolderStruct.FolderSize
    End Function

    ''' <summary>
    ''' Fields set before the call identify the folder; after it they hold what FolderGet wrote
    ''' back.
    ''' </summary>
    Public Function GetFolder() As Integer
        Dim FolderStruct As IFOLDERTYPE
        FolderStruct.ParentFolderPath = CString(ParentFolderPath)
        FolderStruct.FolderName = CString(FolderName)
        FolderStruct.FolderSize = FolderSize

        GetFolder = FolderGet(FolderStruct)

        ParentFolderPath = NonCString(FolderStruct.ParentFolderPath)
        FolderName = NonCString(FolderStruct.FolderName)
        FolderSize = FolderStruct.FolderSize
    End Function

    ''' <summary>
    ''' FolderRemove gets the fields as they stand, and they are still refreshed from the structure
    ''' afterwards.
    ''' </summary>
    Public Function RemoveFolder() As Integer
        Dim FolderStruct As IFOLDERTYPE
        FolderStruct.ParentFolderPath = CString(ParentFolderPath)
        FolderStruct.FolderName = CString(FolderName)
        FolderStruct.FolderSize = FolderSize

        RemoveFolder = FolderRemove(FolderStruct)

        ParentFolderPath = NonCString(FolderStruct.ParentFolderPath)
        FolderName = NonCString(FolderStruct.FolderName)
        FolderSize = FolderStruct.FolderSize

    End Function

    ''' <summary>
    ''' Old values come from the fields and new values from the arguments; both structures go to
    ''' FolderEdit in that order.
    ''' </summary>
    Public Function EditFolder(ByVal NewParentFolderPath As String, ByVal NewFolderName As String, ByVal NewFolderSize As Integer) As Integer
        Dim OldFolderStruct As IFOLDERTYPE
        OldFolderStruct.ParentFolderPath = CString(ParentFolderPath)
        OldFolderStruct.FolderName = CString(FolderName)
        OldFolderStruct.FolderSize = FolderSize

        Dim NewFolderStruct As IFOLDERTYPE
        NewFolderStruct.ParentFolderPath = CString(NewParentFolderPath)
        NewFolderStruct.FolderName = CString(NewFolderName)
        NewFolderStruct.FolderSize = NewFolderSize

        EditFolder = FolderEdit(OldFolderStruct, NewFolderStruct)

        ' Only the old structure is copied back, so the New arguments never reach the fields; they
        ' show whatever FolderEdit left in the old structure.
        ParentFolderPath = NonCString(OldFolderStruct.ParentFolderPath)
        FolderName = NonCString(OldFolderStruct.FolderName)
        FolderSize = OldFolderStruct.FolderSize

    End Function

    ''' <summary>
    ''' Only ParentFolderPath is sent; FolderName is ignored. ReScan is ByRef and handed straight to
    ''' ScanFolders with a fixed False third argument. XMLIndex.Load calls this to build a missing
    ''' _index.xml.
    ''' </summary>
    Public Function IndexFolder(Optional ByRef ReScan As Boolean = False) As Integer
        IndexFolder = ScanFolders(CString(ParentFolderPath), ReScan, False)
    End Function
    ''' <summary>
    ''' Same as IndexFolder but calls ScanContacts, and ReScan has no default.
    ''' </summary>
    Public Function IndexContactsFolder(ByRef ReScan As Boolean) As Integer
        IndexContactsFolder = ScanContacts(CString(ParentFolderPath), ReScan)
    End Function

    ''' <summary>
    ''' Username and Postoffice choose the per-user FILEROOT folder under the postoffice root.
    ''' </summary>
    Public Function GetPhysicalPath(ByVal RelativePath As String, ByVal Username As String, ByVal Postoffice As String) As String
        ' Forward slashes become backslashes before SecurePath, so the prefix and colon tests
        ' below see the secured form.
        Dim PhysicalPath As String = ItemPathDetailsBase.SecurePath(Replace(RelativePath, "/", "\"))
        Dim BasePath As String = ""

        'If we haven't specified a fileroot path, then we must put the base path in here...
        If Not PhysicalPath.StartsWith("$FILEROOT") Or PhysicalPath.Contains(":") Then
            ' Taken when the path lacks the $FILEROOT prefix or contains a colon. Or does not
            ' short-circuit, so both tests always run. The result is the user's FILEROOT folder
            ' alone, without the relative part.
            BasePath = CylaTia.Common.GetPostofficeRoot(Postoffice) & "\FILEROOT\" & Username
        Else
            BasePath = Replace(PhysicalPath, "$FILEROOT", CylaTia.Common.GetPostofficeRoot(Postoffice) & "\FILEROOT\" & Username)
        End If

        ' If we specify a UNC share, then we have to reinstate the leading //
        If BasePath.StartsWith("\\") Then
        ElseIf BasePath.StartsWith("\") Then
            ' A double leading backslash (UNC) is kept as is; a single one is dropped, so
            ' "\data\x" becomes "data\x".
            BasePath = BasePath.Substring(1)
        End If

        Return BasePath
    End Function
    ''' <summary>
    ''' The postoffice-scoped "MailRoot" option is tried first, then the "Mail Root" registry value
    ''' on Host. The postoffice name and a PUBROOT or MAILROOT folder are appended.
    ''' </summary>
    Public Function GetFolderRoot(ByVal FolderRootType As FolderRootType, ByVal Postoffice As String) As String
        Dim MailRoot As String
        Using SysOption As New SystemOption
            SysOption.Host = Host
            SysOption.Scope = Configuration.Schemas.OptionsScope.Postoffice
            SysOption.Query = Postoffice
            SysOption.ValueName = "MailRoot"
            SysOption.GetOption()
            MailRoot = SysOption.Value

            If String.IsNullOrEmpty(MailRoot) Then
                ' Used only when the option gave nothing; it writes into MailRoot through the last
                ' argument.
                SystemOption.GetRemoteRegistryString(Host, "SOFTWARE\CylaTia\CylaTia", "Mail Root", MailRoot)
            End If

            If Not String.IsNullOrEmpty(MailRoot) Then
                ' Example: root "D:\Mail", postoffice "main", MailRoot type gives
                ' "D:\Mail\main\MAILROOT".
                MailRoot = MailRoot & "\" & Postoffice
                Select Case FolderRootType
                    Case Global.CylaTia.StoreFolders.FolderRootType.PubRoot

                        MailRoot = MailRoot & "\PUBROOT"
                    Case Else
                        MailRoot = MailRoot & "\MAILROOT"
                End Select
            End If
        End Using

        ' When neither source supplied a value, the empty result is returned without any suffix.
        Return MailRoot
    End Function

End Class
