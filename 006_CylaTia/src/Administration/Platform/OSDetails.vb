Imports System.Runtime.InteropServices
Namespace Administration.Platform

    '************************************************************************************************************
    ' IMPORTANT: You should test for OS version by checking for the presence of particular functionality or
    ' technology, rather than by checking the operating system version directly. When you must use the operating
    ' system version and you run your application on Windows 95 or later, Windows NT version 4.0 or later  or 
    ' Windows 2000, use the GetFileVersion function included in the ShellManager sample.
    ' If you run your application on earlier versions of Windows, GetFileVersion load COMCTL32.DLL.  
    ' GetVersion does not report service pack details But GetVersionEx functions returns the build and
    ' the service pack  
    '************************************************************************************************************

    Public Class OSDetails
        '****************************
        '*    GetVersionEx constants 
        '*
        Enum OSVerComparison
            ''' <summary>
            ''' These values go unchanged into VerSetConditionMask as the Condition byte, so each
            ''' must stay equal to its VER_ constant below (Equal 1 through LessOrEqual 5).
            ''' </summary>
            Less = 4 'Value is less than the specified value. 
            LessOrEqual = 5 'Value is less than or equal To the specified value.
            Equal = 1 'Value is equal To the specified value.
            GreaterOrEqual = 3 ' Value is greater than or equal To the specified value.
            Greater = 2 ' Value is greater than the specified value.
        End Enum
        ''' <summary>
        ''' Values mirror VER_NT_WORKSTATION, VER_NT_DOMAIN_CONTROLLER and VER_NT_SERVER because
        ''' bProductType is assigned straight into this enum. 0 marks systems where no product type
        ''' is read.
        ''' </summary>
        Enum ProductType
            OSTypeUnSupported = 0
            OSTypeWorkStation = 1 'VER_NT_WORKSTATION  
            OSTypeDomainController = 2 'VER_NT_DOMAIN_CONTROLLER 
            OSTypeServer = 3 'VER_NT_SERVER  
        End Enum
        ''' <summary>
        ''' Members are the VER_SUITE_ bit values. wSuiteMask is assigned directly, so the stored
        ''' value can combine several bits rather than being one named member.
        ''' </summary>
        Enum SuiteType
            SuiteUnSupported = 0 'OS unsupported by this class
            SuiteBackOffice = &H4 ' [Windows NT 4.0 only] Microsoft BackOffice components are installed.  
            SuiteDataCenterServer = &H80 'Windows 2003 Enterprise and Datacenter editions only] The system is running in Windows 2000 Advanced DataCenter R2 Server.  
            SuiteAdvancedServer = &H2 ' [Windows NT 4.0 only] Windows NT 4.0 Enterprise Edition or Windows 2000 Advanced Server is installed. 
            SuiteSmallBusinessServer = &H1 '[Windows NT 4.0 only] Microsoft Small Business Server is installed with the restrictive client license in force. 
            SuiteSmallBusinessRestricted = &H20 '[Windows 2000 only] Microsoft Small Business Server is installed.  
            SuiteTerminalServices = &H10 '[Windows 2003 and higher only] Terminal Services is installed.
            _SuiteCommunications = &H8
            _SuiteEmbeddedNT = &H40
            _SuiteSingleUser = &H100
        End Enum
        ''' <summary>
        ''' Order matters. IsNT compares with WinNT3 and IsVistaOrLater with WinVista using &gt;=,
        ''' and OSName uses the numeric value as an index into m_OSString, so a new member must fit
        ''' both.
        ''' </summary>
        Public Enum OSType
            Win32s
            Win95
            Win95OSR2
            Win98
            Win98R2
            WinME
            WinNT3
            WinNT31
            WinNT35
            WinNT4
            Win2000
            Win2003
            Win2008
            WinVista
            Win2008R2
            Win7
            WinDontKnow
        End Enum
        Public Enum CheckOS
            Win9x
            WinNT
        End Enum

        '************************************************************
        '*    Structure containing OS information.  This is used   
        '*    with the GetVersionEx call earlier in the sample.   
        '*
        Private Structure OSVERSIONINFO
            Dim dwOSVersionInfoSize As Int32
            Dim dwMajorVersion As Int32
            Dim dwMinorVersion As Int32
            Dim dwBuildNumber As Int32
            Dim dwPlatformId As Int32
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128), VBFixedString(128)> Dim szCSDVersion() As Char
        End Structure

        Private Structure OSVERSIONINFOEX
            Dim dwOSVersionInfoSize As Int32
            Dim dwMajorVersion As Int32
            Dim dwMinorVersion As Int32
            Dim dwBuildNumber As Int32
            Dim dwPlatformId As Int32
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128), VBFixedString(128)> Dim szCSDVersion() As Char
            Dim wSPMajor As Int16
            Dim wSPMinor As Int16
            Dim wSuiteMask As Int16
            Dim bProductType As Byte
            Dim bReserved As Byte
        End Structure

        '**************************************************************
        '*    VER_PLATFORM_WIN32s:
        '*      Win32s on Windows 3.1.
        '*    VER_PLATFORM_WIN32_WINDOWS:
        '*      Win32 on Windows 95 or higher.
        '*    VER_PLATFORM_WIN32_NT:
        '*      Windows NT 3.51, windows NT 4.0,  Windows 2000 or higher.
        Private Const VER_PLATFORM_WIN32s As Integer = 0
        Private Const VER_PLATFORM_WIN32_WINDOWS As Integer = 1
        Private Const VER_PLATFORM_WIN32_NT As Integer = 2

        '*************************************************************************
        '************    VerifyVersionInfo flags *********************************

        Private Const VER_SUITE_SMALLBUSINESS As Int32 = 1
        Private Const VER_SUITE_ENTERPRISE As Int32 = 2
        Private Const VER_SUITE_BACKOFFICE As Int32 = 4
        Private Const VER_SUITE_COMMUNICATIONS As Int32 = 8
        Private Const VER_SUITE_TERMINAL As Int32 = 16
        Private Const VER_SUITE_SMALLBUSINESS_RESTRICTED As Int32 = 32
        Private Const VER_SUITE_EMBEDDEDNT As Int32 = 64
        Private Const VER_SUITE_DATACENTER As Int32 = 128
        Private Const VER_SUITE_SINGLEUSERTS As Int32 = 256

        Private Const VER_NT_WORKSTATION As Int32 = 1
        Private Const VER_NT_DOMAIN_CONTROLLER As Int32 = 2
        Private Const VER_NT_SERVER As Int32 = 3

        Private Const VER_MINORVERSION As Int32 = &H1
        Private Const VER_MAJORVERSION As Int32 = &H2
        Private Const VER_BUILDNUMBER As Int32 = &H4
        Private Const VER_PLATFORMID As Int32 = &H8
        Private Const VER_SERVICEPACKMINOR As Int32 = &H10
        Private Const VER_SERVICEPACKMAJOR As Int32 = &H20
        Private Const VER_SUITENAME As Int32 = &H40
        Private Const VER_PRODUCT_TYPE As Int32 = &H80

        Private Const VER_EQUAL As Int16 = 1
        Private Const VER_GREATER As Int16 = 2
        Private Const VER_GREATER_EQUAL As Int16 = 3
        Private Const VER_LESS As Int16 = 4
        Private Const VER_LESS_EQUAL As Int16 = 5
        Private Const VER_AND As Int16 = 6
        Private Const VER_OR As Int16 = 7

        Private Const VER_CONDITION_MASK As Int16 = 7
        Private Const VER_NUM_BITS_PER_CONDITION_MASK As Int16 = 3

        '***************************************************************
        '*    GetVersionEx function used in the Class Initialisation
        '*
        '*    NOTE: Windows 95 and Windows NT 3.51 require long filenames
        '*          have been mapped to 8.3 format filenames. To avoid
        '*          problems, this code should work with the 8.3 format
        '*          name of kernel32

        '*************************************************************************
        '************    VerifyVersionInfo flags *********************************
        '* Windows 3Y and 2000 OS
        Private Declare Function GetOSVersion Lib "kernel32" _
        Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) _
            As Int32
        Private Declare Function GetOSVersionEx Lib "kernel32" _
            Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFOEX) _
                As Int32

        Private Declare Function VerifyVersionInfo Lib "kernel32" _
        Alias "VerifyVersionInfoA" (ByRef lpVersionInformation As OSVERSIONINFOEX, _
        ByVal dwTypeMask As Int32, ByVal dwlConditionMask As UInt64) As Int32

        Private Declare Function VerSetConditionMask Lib "kernel32" _
       Alias "VerSetConditionMask" (ByVal ConditionMask As UInt64, _
       ByVal TypeMask As Int32, ByVal Condition As Byte) As UInt64

        '****************************************************************
        '*    ZeroMemory (RtlMoveMemory) used in Class Initialization
        '*
        Private Declare Sub ZeroMemory Lib "kernel32" _
        Alias "RtlMoveMemory" (ByRef dest As System.IntPtr, _
        ByVal numBytes As Int32)


        '*************************************************
        '*    Local variables to store version numbers
        '*
        Private m_OS As OSType
        Private m_OSString() As String
        Private m_Major As Int32
        Private m_Minor As Int32
        Private m_BuildNumber As Int32
        Private m_SPMajor As Int32
        Private m_SPMinor As Int32
        Private m_PSSInfo As String
        Private m_IsVerifyAvailable As Boolean
        Private m_SupportsMultipleIISSites As Boolean

        Private m_SuiteType As SuiteType
        Private m_ProductType As ProductType

        '**********************************************************************
        '*    This subroutine assigns an appropriate value to the 
        '*    module-level variables storing OS information
        '*
        Private Sub Class_Initialize_Renamed()
            Dim ret As Int32
            Dim osvi As OSVERSIONINFO = New OSVERSIONINFO()
            Dim osviEx As OSVERSIONINFOEX = New OSVERSIONINFOEX()
            Dim I As Integer

            '*******************************************
            '*    Set the list of string in an array 
            '*
            ReDim m_OSString(16)
            m_OSString(0) = "Win32s"
            m_OSString(1) = "Windows '95"
            m_OSString(2) = "Windows '95 OSR 2"
            m_OSString(3) = "Windows '98"
            m_OSString(4) = "Windows '98 Release 2"
            m_OSString(5) = "Windows ME"
            m_OSString(6) = "Windows NT 3.0"
            m_OSString(7) = "Windows NT 3.1"
            m_OSString(8) = "Windows NT 3.5"
            m_OSString(9) = "Windows NT 4.0"
            m_OSString(10) = "Windows 2000"
            m_OSString(11) = "Windows 2003"
            m_OSString(12) = "Windows 2008"
            m_OSString(13) = "Windows Vista"
            m_OSString(14) = "Windows 2008 R2"
            m_OSString(15) = "Windows 7"
            m_OSString(16) = "Unknown"

            '*******************************************
            '*    Set the structure size prior to API function
            '*    Requires a long: 156 byte structure
            '*
            osvi.dwOSVersionInfoSize = Len(osvi)
            osviEx.dwOSVersionInfoSize = Len(osviEx)

            '*****************************************
            '*    Retrieve version info
            '*
            ' Environment.OSVersion gives what GetVersionExA gives, on every platform.
            osvi.dwPlatformId = Environment.OSVersion.Platform
            osvi.dwMajorVersion = Environment.OSVersion.Version.Major
            osvi.dwMinorVersion = Environment.OSVersion.Version.Minor
            osvi.dwBuildNumber = Environment.OSVersion.Version.Build
            osvi.szCSDVersion = Environment.OSVersion.ServicePack.ToCharArray()

            ' The plain structure is queried first. The extended one is requested only on
            ' NT-platform systems with major version 5 or higher, so older systems never receive
            ' the larger structure.
            If osvi.dwPlatformId = VER_PLATFORM_WIN32_NT And osvi.dwMajorVersion >= 5 Then
                ret = GetOSVersionEx(osviEx)
                '*****************************************
                '*    Pick out the version information
                '*    Points to the dwMajorVersion member
                '*    of the OSVERSIONINFO structure
                m_Major = osviEx.dwMajorVersion
                '*    Points to the dwMinorVersion member
                '*    of the OSVERSIONINFO structure
                m_Minor = osviEx.dwMinorVersion
                '*    Points to the dwBuildNumber
                '*    member of the OSVERSIONINFO structure
                m_BuildNumber = osviEx.dwBuildNumber
                '*    Points to the wSPMajor member 
                '*    (0 if undefined) of the OSVERSIONINFOEX structure
                m_SPMajor = osviEx.wSPMajor
                '*    Points to the wSPMinor member 
                '*    (0 if undefined) of the OSVERSIONINFOEX structure
                m_SPMinor = osviEx.wSPMinor

                m_PSSInfo = osviEx.szCSDVersion

                '*    Chop off the trailing half null required for unicode
                If Len(m_PSSInfo) > 0 Then
                    If InStr(m_PSSInfo, vbNullChar) > 0 Then
                        m_PSSInfo = Left(m_PSSInfo, InStr(m_PSSInfo, vbNullChar) - 1)
                    End If
                End If
                ' CheckVersion uses the native VerifyVersionInfo path only when this flag is set,
                ' which happens only on NT 5.0 or later.
                m_IsVerifyAvailable = True
                m_ProductType = osviEx.bProductType
                m_SuiteType = osviEx.wSuiteMask

                ' Major 6 is split by minor version, and product type separates the workstation
                ' release from the server release of the same number. For example, 6.1 with
                ' OSTypeWorkStation gives Win7, and any other product type gives Win2008R2.
                If m_Major >= 6 Then ' Windows Vista, Win 7, Win 2k8, R2

                    '*************************************************
                    '*    Major version = 6 and Minor version = 1
                    '*
                    '*  if Product type is OSTypeDomainController 
                    '*     Windows 2008  R2 - if Product Type is OSTypeServer
                    '*  And 
                    '*     Windows 7 - if Product Type is OSTypeWorkStation
                    '************************************************************
                    '*  if Product type is OSTypeDomainController 
                    '*     Windows 2008    - if Product Type is OSTypeServer
                    '*  And 
                    '*     Windows Vista - if Product Type is OSTypeWorkStation
                    Select Case m_Minor
                        Case 0
                            If m_ProductType = ProductType.OSTypeWorkStation Then
                                m_OS = OSType.WinVista
                            Else
                                m_OS = OSType.Win2008
                            End If
                        Case 1
                            If m_ProductType = ProductType.OSTypeWorkStation Then
                                m_OS = OSType.Win7
                            Else
                                m_OS = OSType.Win2008R2
                            End If
                        Case Else 'Unknown Windows NT version
                    End Select
                ElseIf m_Minor = 2 Then
                    '*****************************
                    '*  Windows server 2003, 2003 R2
                    m_OS = OSType.Win2003

                Else
                    m_OS = OSType.Win2000
                End If

            Else

                m_Major = osvi.dwMajorVersion
                m_Minor = osvi.dwMinorVersion
                m_BuildNumber = osvi.dwBuildNumber
                '*****************************************
                '*    Pick out the version information
                m_PSSInfo = osvi.szCSDVersion
                m_IsVerifyAvailable = False
                m_ProductType = ProductType.OSTypeUnSupported
                m_SuiteType = SuiteType.SuiteUnSupported

                '*    Chop off the trailing half null required for unicode
                If Len(m_PSSInfo) > 0 Then
                    If InStr(m_PSSInfo, vbNullChar) > 0 Then
                        m_PSSInfo = Left(m_PSSInfo, InStr(m_PSSInfo, vbNullChar) - 1)
                    End If
                End If
                Select Case osvi.dwPlatformId

                    Case VER_PLATFORM_WIN32_WINDOWS

                        ' On the Windows platform the high word of dwBuildNumber carries version
                        ' bytes, so only the low word is the build number.
                        m_BuildNumber = LOWORD(m_BuildNumber)

                        If m_Major = 4 And m_Minor = 0 Then
                            '***********************
                            '*    Windows 95 or
                            '*    Windows 95 OSR 2
                            If m_BuildNumber = 950 Then
                                m_OS = OSType.Win95
                            Else
                                m_OS = OSType.Win95OSR2
                            End If
                        ElseIf m_Major = 4 And m_Minor = 10 Then
                            '***********************
                            '*    Windows 98 or
                            '*    Windows 98 release 2
                            If m_BuildNumber = 1998 Then
                                m_OS = OSType.Win98
                            Else
                                m_OS = OSType.Win98R2
                            End If
                        ElseIf m_Major >= 4 And m_Minor > 10 Then

                            m_OS = OSType.WinME
                        End If

                    Case VER_PLATFORM_WIN32_NT
                        '*****************************************
                        '*    Pick out the version information
                        '*    Points to the dwMajorVersion member
                        '*    of the OSVERSIONINFO structure

                        If m_Major = 3 And m_Minor = 0 Then
                            m_OS = OSType.WinNT3
                        ElseIf m_Major = 3 And m_Minor = 1 Then
                            m_OS = OSType.WinNT31
                        ElseIf m_Major = 4 Then
                            m_OS = OSType.WinNT4
                        End If
                        ' Keeps the low 16 bits without the sign handling used by LOWORD, so the
                        ' result is always 0 to 65535.
                        m_BuildNumber = m_BuildNumber And &HFFFF&
                        ' The NT path has no wSPMajor field, so the service pack is read from the
                        ' CSD text. The lowest digit from 1 to 6 found anywhere in it wins, e.g.
                        ' "Service Pack 3" gives 3.
                        For I = 1 To 6
                            If InStr(m_PSSInfo, Trim(Str(I))) > 0 Then
                                m_SPMajor = I
                                Exit For
                            End If
                        Next
                        ' "6a" is recorded as service pack 6.1, overriding the 6 found by the
                        ' loop.
                        If InStr(m_PSSInfo, "6a") > 0 Then
                            m_SPMajor = 6
                            m_SPMinor = 1
                        End If
                    ' Any other platform id, including VER_PLATFORM_WIN32s, is reported as Win32s.
                    Case Else
                        m_OS = OSType.Win32s
                End Select
            End If

        End Sub

        '*********************************************************
        '*    Property functions used to return data values
        '*
        Public Sub New()

            Class_Initialize_Renamed()
        End Sub

        Public Function OSEnum() As OSType
            OSEnum = m_OS
        End Function

        Public Function OSName() As String
            OSName = m_OSString(m_OS)
        End Function

        Public Function OSMajorVersion() As Int32
            OSMajorVersion = m_Major
        End Function

        Public Function OSMinorVersion() As Int32
            OSMinorVersion = m_Minor
        End Function

        Public Function OSSPMajorVersion() As Int32
            OSSPMajorVersion = m_SPMajor
        End Function

        Public Function OSSPMinorVersion() As Int32
            OSSPMinorVersion = m_SPMinor
        End Function

        Function OSBuildNumber() As Int32
            OSBuildNumber = m_BuildNumber
        End Function

        Function PSSInfo() As String
            PSSInfo = m_PSSInfo
        End Function

        ''' <summary>
        ''' True for every member from WinNT3 onward, including WinDontKnow, because it is ordered
        ''' after them.
        ''' </summary>
        ReadOnly Property IsNT() As Boolean
            Get
                IsNT = (m_OS >= OSType.WinNT3)
            End Get
        End Property

        ReadOnly Property IsNT4() As Boolean
            Get
                IsNT4 = (m_OS = OSType.WinNT4)
            End Get
        End Property

        ReadOnly Property IsWin2K() As Boolean
            Get
                ' True for Win2000, Win2003 and Win2008 only; Win2008R2, Vista and Win7 return
                ' False.
                IsWin2K = (m_OS = OSType.Win2000 Or m_OS = OSType.Win2003 Or m_OS = OSType.Win2008)
            End Get
        End Property

        ReadOnly Property IsWin2K3() As Boolean
            Get
                IsWin2K3 = (m_OS = OSType.Win2003)
            End Get
        End Property

        ReadOnly Property IsWin2K8() As Boolean
            Get
                IsWin2K8 = (m_OS = OSType.Win2008)
            End Get
        End Property


        ReadOnly Property IsVistaOrLater() As Boolean
            Get
                IsVistaOrLater = (m_OS >= OSType.WinVista)
            End Get
        End Property

        ''' <summary>
        ''' Any product type other than workstation qualifies; among workstation releases only Vista
        ''' and Win7 do.
        ''' </summary>
        ReadOnly Property SupportsMultipleIISSites() As Boolean
            Get
                ' Vista, Win7, Win 2008
                SupportsMultipleIISSites = (m_ProductType <> ProductType.OSTypeWorkStation Or m_OS = OSType.Win7 Or m_OS = OSType.WinVista)
            End Get
        End Property

        ReadOnly Property SupportsVerify() As Boolean
            Get
                SupportsVerify = m_IsVerifyAvailable
            End Get
        End Property

        ReadOnly Property OSProductType() As ProductType
            Get
                OSProductType = m_ProductType
            End Get
        End Property

        ReadOnly Property OSSuiteType() As SuiteType
            Get
                OSSuiteType = m_SuiteType
            End Get
        End Property

        ''' <summary>
        ''' Arguments below zero mean "do not compare this field", and BuildNumber, SPMajor and
        ''' SPMinor default to -1. The same comparison is applied to every field that is supplied.
        ''' </summary>
        Function CheckVersion(ByVal CheckType As OSVerComparison, ByVal MajorVersion As Integer, _
                ByVal MinorVersion As Integer, Optional ByRef BuildNumber As Integer = -1, _
                 Optional ByRef SPMajor As Integer = -1, Optional ByRef SPMinor As Integer = -1) As Boolean

            Dim ConditionMask As UInt64
            Dim TypeMask As Int32
            Dim ret As Int32
            Dim CondMet As Boolean
            Dim osviex As OSVERSIONINFOEX = New OSVERSIONINFOEX()

            ' Fallback for systems without VerifyVersionInfo. It compares the values cached in the
            ' constructor, field by field from major down to build. The service pack arguments are
            ' not consulted here.
            If Not m_IsVerifyAvailable Then
                Select Case CheckType
                    Case OSVerComparison.Greater
                        CondMet = (m_Major > MajorVersion)
                        If Not CondMet Then
                            CondMet = (m_Major = MajorVersion)
                            If CondMet Then
                                If MinorVersion >= 0 Then
                                    CondMet = (m_Minor > MinorVersion)
                                    If Not CondMet Then
                                        CondMet = (m_Minor = MinorVersion)
                                        If CondMet Then
                                            If BuildNumber >= 0 Then
                                                CondMet = (m_BuildNumber > BuildNumber)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Case OSVerComparison.GreaterOrEqual
                        CondMet = (m_Major >= MajorVersion)
                        If CondMet Then
                            If MinorVersion >= 0 Then
                                CondMet = (m_Minor >= MinorVersion)
                                If CondMet Then
                                    If BuildNumber >= 0 Then
                                        CondMet = (m_BuildNumber >= BuildNumber)
                                    End If
                                End If
                            End If
                        End If
                    Case OSVerComparison.Equal
                        CondMet = (m_Major = MajorVersion)
                        If CondMet Then
                            If MinorVersion >= 0 Then
                                CondMet = (m_Minor = MinorVersion)
                                If CondMet Then
                                    If BuildNumber >= 0 Then
                                        CondMet = (m_BuildNumber = BuildNumber)
                                    End If
                                End If
                            End If
                        End If
                    Case OSVerComparison.LessOrEqual
                        CondMet = (m_Major < MajorVersion)
                        If Not CondMet Then
                            CondMet = (m_Major = MajorVersion)
                            If CondMet Then
                                If MinorVersion >= 0 Then
                                    CondMet = (m_Minor < MinorVersion)
                                    If Not CondMet Then
                                        CondMet = (m_Minor = MinorVersion)
                                        If CondMet Then
                                            If BuildNumber >= 0 Then
                                                CondMet = (m_BuildNumber <= BuildNumber)
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    Case OSVerComparison.Less
                        CondMet = (m_Major < MajorVersion)
                        If Not CondMet Then
                            CondMet = (m_Major = MajorVersion)
                            If CondMet Then
                                If MinorVersion >= 0 Then
                                    CondMet = (m_Minor < MinorVersion)
                                    If Not CondMet Then
                                        CondMet = (m_Minor = MinorVersion)
                                        If CondMet Then
                                            If BuildNumber >= 0 Then
                                                CondMet = (m_BuildNumber < BuildNumber)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If

                End Select
            Else 'Used when verify is available

                ' VerifyVersionInfo checks this size field to recognise the extended layout.
                osviex.dwOSVersionInfoSize = Len(osviex)

                ' Each supplied field is written into the structure, added to TypeMask and given
                ' the same condition in ConditionMask. VerifyVersionInfo compares only the fields
                ' named in TypeMask.
                If MajorVersion >= 0 Then
                    osviex.dwMajorVersion = MajorVersion
                    ConditionMask = VerSetConditionMask(ConditionMask, VER_MAJORVERSION, CheckType)
                    TypeMask = VER_MAJORVERSION
                End If
                If MinorVersion >= 0 Then
                    osviex.dwMinorVersion = MinorVersion
                    ConditionMask = VerSetConditionMask(ConditionMask, VER_MINORVERSION, CheckType)
                    TypeMask = TypeMask Or VER_MINORVERSION
                End If
                If BuildNumber >= 0 Then
                    osviex.dwBuildNumber = BuildNumber
                    ConditionMask = VerSetConditionMask(ConditionMask, VER_BUILDNUMBER, CheckType)
                    TypeMask = TypeMask Or VER_BUILDNUMBER
                End If
                If SPMajor >= 0 Then
                    osviex.wSPMajor = SPMajor
                    ConditionMask = VerSetConditionMask(ConditionMask, VER_SERVICEPACKMAJOR, CheckType)
                    TypeMask = TypeMask Or VER_SERVICEPACKMAJOR
                End If
                If SPMinor >= 0 Then
                    osviex.wSPMinor = SPMinor
                    ConditionMask = VerSetConditionMask(ConditionMask, VER_SERVICEPACKMINOR, CheckType)
                    TypeMask = TypeMask Or VER_SERVICEPACKMINOR
                End If

                ret = VerifyVersionInfo(osviex, TypeMask, ConditionMask)
                ' VerifyVersionInfo returns nonzero only when every requested comparison holds.
                CondMet = (ret <> 0)
            End If

            CheckVersion = CondMet

        End Function

        ''' <summary>
        ''' Returns the low 16 bits of lData. For example, &amp;H040A07CE gives &amp;H07CE = 1998,
        ''' since that low word is not above 32767.
        ''' </summary>
        Private Function LOWORD(ByVal lData As Int32)
            If (lData And &HFFFF&) > 32767 Then
                lData = lData - &H10000
            Else
                lData = lData And &HFFFF&
            End If

            LOWORD = lData
        End Function


    End Class

End Namespace
