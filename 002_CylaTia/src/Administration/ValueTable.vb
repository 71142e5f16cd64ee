' Wraps a native value-table library. A table is opened from a file or a buffer into an IntPtr
' handle, and every later call takes that handle to move between rows, add or delete rows, read or
' set properties by name, save, and close. The class holds no state of its own. Its helpers build
' a path under the configured directory and turn the text returned by the native side into a .NET
' string.
Imports System.Runtime.InteropServices

Namespace Administration
Public Class ValueTable
    Inherits System.MarshalByRefObject

#Region "Native API Calls"
    Public Declare Function ValueTable_OpenFile Lib "MEAISO.dll" (ByVal FileName As String, ByRef hValueTable As IntPtr) As Integer
    Private Declare Function ValueTable_DeleteFile Lib "MEAISO.dll" (ByVal FileName As String) As Integer
    Public Declare Function ValueTable_OpenBuffer Lib "MEAISO.dll" (ByVal buffer As String, ByVal BuffLen As Integer, ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_SetProperty Lib "MEAISO.dll" (ByVal PropName As String, ByVal PropData As String, ByVal DataLength As Integer, ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_FreeProperty Lib "MEAISO.dll" (ByRef PropData As IntPtr) As Integer
    Private Declare Function ValueTable_GetProperty Lib "MEAISO.dll" (ByVal PropName As String, ByRef PropData As IntPtr, ByRef DataLength As IntPtr, ByVal bIsAttribute As Boolean, ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_Close Lib "MEAISO.dll" (ByRef hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_SetRowByPropValue Lib "MEAISO.dll" (ByVal PropName As String, ByVal PropData As String, ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_FindFirstRow Lib "MEAISO.dll" (ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_FindNextRow Lib "MEAISO.dll" (ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_AddRow Lib "MEAISO.dll" (ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_DeleteRow Lib "MEAISO.dll" (ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_Save Lib "MEAISO.dll" (ByVal hValueTable As IntPtr) As Integer
    Public Declare Function ValueTable_Free Lib "MEAISO.dll" (ByVal hValueTable As IntPtr) As Integer


#End Region


#Region " Methods "


    ''' <summary>
    ''' The base directory is the "Configuration Directory" registry value, with "" as its default.
    ''' It is joined to RelativePath with a backslash, so "C:\Cfg" and "a\b.xml" give
    ''' "C:\Cfg\a\b.xml". An empty base gives a path starting with "\".
    ''' </summary>
    Public Shared Function ValueTable_OpenConfigFile(ByVal RelativePath As String, ByRef hValueTable As IntPtr) As Integer

        Dim pstrBasePath = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\", "Configuration Directory", "", "")
        Dim pstrMeaFilePath As String = pstrBasePath & "\" & RelativePath
        Return ValueTable_OpenFile(pstrMeaFilePath, hValueTable)
    End Function

    ''' <summary>
    ''' PropVal is reset to "" first. When the native read returns 1 with a positive length, the
    ''' text is read as ANSI up to its null terminator, and the native copy is released with
    ''' ValueTable_FreeProperty, whose result is then returned. Otherwise the ValueTable_GetProperty
    ''' result is returned.
    ''' </summary>
    Public Shared Function ValueTable_GetStringProperty(ByVal PropName As String, ByRef PropVal As String, ByVal bIsAttribute As Boolean, ByVal hValueTable As IntPtr) As Long

        PropVal = ""

        Dim vRes As Long
        Dim vaBytes() As Byte
        Dim vLen, vPtr As Long

        Dim Ptr3 As IntPtr

        vRes = ValueTable_GetProperty(PropName, vPtr, vLen, bIsAttribute, hValueTable)

        If (vRes = 1 And vLen > 0) Then
            ReDim vaBytes(vLen - 2)
            Ptr3 = New IntPtr(vPtr)
            PropVal = Marshal.PtrToStringAnsi(Ptr3)

            vRes = ValueTable_FreeProperty(vPtr)
        End If

        ValueTable_GetStringProperty = vRes

    End Function


    ''' <summary>
    ''' ValueTable_Save runs only when the property was set and returned 1, so the function returns
    ''' either the save result or the failed set result. The length passed is Len(PropVal), the
    ''' number of characters.
    ''' </summary>
    Public Shared Function ValueTable_SetStringProperty(ByVal PropName As String, ByVal PropVal As String, ByVal hValueTable As IntPtr) As Long

        Dim vRes As Long
        vRes = ValueTable_SetProperty(PropName, PropVal, Len(PropVal), hValueTable)
        If (vRes = 1) Then
            vRes = ValueTable_Save(hValueTable)
        End If
        ValueTable_SetStringProperty = vRes

    End Function

#End Region

End Class
End Namespace
