' Applies one-off upgrade changes to an existing installation. ApplyPatches runs
' PatchHostingController without forcing, so the postoffice file is rewritten only when the
' HostingController service has a non-empty ImagePath. Under a HARD service policy it then calls
' GrantFileOwnerReadAccess for IME_SYSTEM on two runtime DLLs in the Windows system directory.
' PatchHostingController rewrites POSTOFFICE.TAB so each line has three tab-separated fields,
' using POSTOFFICE.HC both as its output and as a marker that the patch has already run.
Option Explicit On 

Imports System.IO

Public Module modPatch

    Public Sub ApplyPatches()

        Dim sServicePolicy As String
        Dim bRet As Boolean

        ' 2005.08.31
        Call PatchHostingController(False)


        ' ex-2.0
        sServicePolicy = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", 0)

        ' UCase makes the comparison case-insensitive, so "hard" or "Hard" also qualifies; any
        ' other value skips both grants.
        If UCase(sServicePolicy) = "HARD" Then
            ' Ensure high level lockdown can load updated C runtime dependencies
            Dim sRootDirectory As String
            Dim sFile As String
            Dim sUserName As String

            sRootDirectory = GetWindowsSystemDirectory()
            sFile = sRootDirectory & "\MSVCP71.dll"
            sUserName = "IME_SYSTEM"
            bRet = GrantFileOwnerReadAccess(sFile, sUserName, True)
            sFile = sRootDirectory & "\MSVCR71.dll"
            sUserName = "IME_SYSTEM"
            bRet = GrantFileOwnerReadAccess(sFile, sUserName, True)
        End If
    End Sub

    Public Function FileExists(ByRef sFileName) As Boolean
        ' File.Exists returns False rather than throwing for a null, empty or invalid path, or
        ' when access is denied.
        FileExists = File.Exists(sFileName)
    End Function

    Public Sub PatchHostingController(ByRef bForce As Boolean)

        Dim bChangeMade As Boolean
        Dim bUpdateCylaTiaService As Boolean
        Dim sHCString As String
        Dim sTabLine As String
        Dim sTabData As String
        Dim sTabFile As String
        Dim sHCFile As String
        Dim sBakFile As String
        Dim fTab As Integer
        Dim fHC As Integer
        Dim sDomainName As String
        Dim sApplicationID As String
        Dim sRunningMode As String

        ' 2003.08.12
        If bForce Then
            bUpdateCylaTiaService = True
        Else
            bUpdateCylaTiaService = Len(GetRegistryString("SYSTEM\CurrentControlSet\Services\HostingController", "ImagePath", 0)) > 0
        End If

        bChangeMade = False

        ' 2003.08.12
        If bUpdateCylaTiaService Then
            sTabFile = GetMailConfigDirectory() & "\POSTOFFICE.TAB"
            sHCFile = GetMailConfigDirectory() & "\POSTOFFICE.HC"
            sBakFile = GetMailConfigDirectory() & "\POSTOFFICE.BAK"

            ' Once POSTOFFICE.HC exists this block never runs again, because the file is left in
            ' place whether or not any line changed.
            If Not FileExists(sHCFile) Then

                ' From here every error is ignored: a missing TAB file leaves Err set, so nothing
                ' is written, and a Kill of an absent BAK file does not stop the swap below.
                On Error Resume Next

                fTab = FreeFile()
                FileOpen(fTab, sTabFile, OpenMode.Input)

                If Err.Number = 0 Then

                    fHC = FreeFile()
                    FileOpen(fHC, sHCFile, OpenMode.Output)

                    Do While Not EOF(fTab)

                        sTabLine = LineInput(fTab)

                        sDomainName = GetListItem(sTabLine, vbTab, 1)
                        sApplicationID = GetListItem(sTabLine, vbTab, 2)

                        ' A line with fewer than three fields, or an empty third field, takes item
                        ' 1 as its third field; for example, items A and B are written as A, B, A.
                        ' Fields after the third are dropped, since only three are written.
                        If GetFieldCount(sTabLine, vbTab) < 3 Then
                            sRunningMode = sDomainName
                            bChangeMade = True
                        Else
                            sRunningMode = GetListItem(sTabLine, vbTab, 3)
                            If Len(sRunningMode) <= 0 Then
                                sRunningMode = sDomainName
                                bChangeMade = True
                            End If
                        End If

                        sTabData = sDomainName & vbTab & sApplicationID & vbTab & sRunningMode

                        PrintLine(fHC, sTabData)
                    Loop

                    FileClose(fHC)
                    FileClose(fTab)

                    ' The old TAB file is kept as BAK and replaced by a copy of HC only when some
                    ' line actually gained a third field.
                    If bChangeMade Then
                        Kill(sBakFile)
                        Rename(sTabFile, sBakFile)
                        FileCopy(sHCFile, sTabFile)
                    End If

                End If

            End If

        End If

    End Sub

End Module
