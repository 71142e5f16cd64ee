' Removes a Microsoft Management Console snap-in's registration from HKEY_LOCAL_MACHINE and checks
' one COM server path. MMCDeleteSnapIn can first enumerate the node types listed under the snap-in
' and pass each one to MMCDeleteNodeType. It then deletes the snap-in's own subkeys and, last, its
' key. In both deleters child keys are removed before their parents. FixPropertyBagKey only reads
' and logs.
Option Explicit On 

Module modClean

    Public Function MMCDeleteNodeType(ByVal NodeTypeClassID As String) As Boolean

        Dim lRet As Integer
        Dim sRegRoot As String

        ' Deepest keys go first: the four Extensions children, then Extensions and
        ' DynamicExtensions, then the node type key itself, so each parent has already been
        ' emptied when its turn comes.
        sRegRoot = "SOFTWARE\Microsoft\MMC\NodeTypes\" & NodeTypeClassID & "\Extensions"
        lRet = DeleteRegistryKey(sRegRoot, "NameSpace", 0)
        lRet = DeleteRegistryKey(sRegRoot, "Task", 0)
        lRet = DeleteRegistryKey(sRegRoot, "ContextMenu", 0)
        lRet = DeleteRegistryKey(sRegRoot, "PropertySheet", 0)

        sRegRoot = "SOFTWARE\Microsoft\MMC\NodeTypes\" & NodeTypeClassID
        lRet = DeleteRegistryKey(sRegRoot, "Extensions", 0)

        sRegRoot = "SOFTWARE\Microsoft\MMC\NodeTypes\" & NodeTypeClassID
        lRet = DeleteRegistryKey(sRegRoot, "DynamicExtensions", 0)

        lRet = DeleteRegistryKey("SOFTWARE\Microsoft\MMC\NodeTypes", NodeTypeClassID, 0)

    End Function

    Public Function MMCDeleteSnapIn(ByVal SnapInClassID As String, ByRef bRemoveNodes As Boolean) As Boolean

        Dim lRet As Integer
        Dim dwIndex As Integer
        Dim hKeyHandle As Integer
        Dim lValueType As Integer
        Dim lDataLen As Integer
        Dim sRegRoot As String
        Dim sKey As String
        Dim sClass As String
        Dim udtFileTime As FILETIME
        Dim lKeyLen As Integer
        Dim lRegResult As Integer
        Dim sKeyName As String

        sClass = ""

        ''Delete all node Types

        If bRemoveNodes Then
            sKey = "SOFTWARE\Microsoft\MMC\SnapIns\" & SnapInClassID & "\NodeTypes"
            ' &H20019 is KEY_READ, enough to enumerate subkeys; if the NodeTypes key cannot be
            ' opened, node removal is skipped and only the deletions below run.
            lRegResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKey, 0, &H20019, hKeyHandle)

            If lRegResult = ERROR_SUCCESS Then
                ' dwIndex never advances because each enumerated subkey is deleted inside the
                ' loop, so the next one moves down to index 0; the loop ends when enumeration
                ' reports anything other than success or more data.
                dwIndex = 0

                Do
                    ' Reset on every pass because RegEnumKeyEx overwrites lKeyLen with the
                    ' returned name's length, which Left then uses to cut the null padding off
                    ' sKeyName.
                    lKeyLen = 2000
                    sKeyName = New String(Chr(0), lKeyLen)
                    lDataLen = 2000

                    lRegResult = RegEnumKeyEx(hKeyHandle, dwIndex, sKeyName, lKeyLen, 0, sClass, lValueType, udtFileTime)

                    If lRegResult = ERROR_SUCCESS Or lRegResult = ERROR_MORE_DATA Then
                        Call MMCDeleteNodeType(Left(sKeyName, lKeyLen))
                        sRegRoot = "SOFTWARE\Microsoft\MMC\SnapIns\" & SnapInClassID & "\NodeTypes"
                        lRet = DeleteRegistryValue(sRegRoot, "", 0)
                        lRet = DeleteRegistryKey(sRegRoot, Left(sKeyName, lKeyLen), 0)
                    End If

                Loop While lRegResult = ERROR_SUCCESS Or lRegResult = ERROR_MORE_DATA

                RegCloseKey(hKeyHandle)
            End If

        End If

        sRegRoot = "SOFTWARE\Microsoft\MMC\SnapIns\" & SnapInClassID
        lRet = DeleteRegistryKey(sRegRoot, "NodeTypes", 0)
        lRet = DeleteRegistryKey(sRegRoot, "Extension", 0)
        lRet = DeleteRegistryKey(sRegRoot, "StandAlone", 0)

        lRet = DeleteRegistryKey("SOFTWARE\Microsoft\MMC\SnapIns", SnapInClassID, 0)

    End Function

    Public Sub FixPropertyBagKey()

        Dim sKey As String
        Dim objFileSystem As Object

        ' The default value of a class's InprocServer32 key holds its server file path; when that
        ' file is missing, the only result is a log entry.
        sKey = GetHKCRRegistryString("CLSID\{D5DE8D20-5BB8-11D1-A1E3-00A0C90F2731}\InprocServer32", "")
        objFileSystem = CreateObject("Scripting.FileSystemObject")

        ' segment 20020718
        If Not (objFileSystem.FileExists(sKey)) Then
            Call LogActivity(0, "MSVBVM60.DLL not registered correctly")
        End If

    End Sub
End Module
