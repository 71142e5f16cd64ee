Option Strict Off
Option Explicit On 
''' <summary>
''' All values are read once by the constructor. Every member afterwards returns that snapshot,
''' except CheckVersion and CheckSuites, which query the running system on NT 5 and later.
''' </summary>
Public Class clsOSDetails

    '-----------------------------------------------------------------------------------------------------------------
    ' Class-Level Types
    '-----------------------------------------------------------------------------------------------------------------
    Private Structure OSVERSIONINFO
        ''' <summary>
        ''' The field order and sizes must match the native ANSI OSVERSIONINFO, because the call
        ''' trusts dwOSVersionInfoSize and fills memory by position.
        ''' </summary>
        Dim dwOSVersionInfoSize As Integer           ' Hold size of this structure
        Dim dwMajorVersion As Integer                ' Major version
        Dim dwMinorVersion As Integer                ' Secondary version
        Dim dwBuildNumber As Integer                 ' OS Build Number
        Dim dwPlatformId As Integer                  ' Operatin System Platform
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128), VBFixedString(128)> Dim szCSDVersion() As Char  ' Last Patch, Service Pack or other additional information
    End Structure
    ''' <summary>
    ''' This is the extended layout. It is the basic one plus service pack, suite mask and product
    ''' type fields, and it must also match the native ANSI layout byte for byte.
    ''' </summary>
    Private Structure OSVERSIONINFOEX
        Dim dwOSVersionInfoSize As Integer           ' Hold size of this structure
        Dim dwMajorVersion As Integer                ' Major version
        Dim dwMinorVersion As Integer                ' Secondary version
        Dim dwBuildNumber As Integer                 ' OS Build Number
        Dim dwPlatformId As Integer                  ' Operatin System Platform
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128), VBFixedString(128)> Dim szCSDVersion() As Char  ' Last Patch, Service Pack or other additional information
        Dim wSPMajor As Short                        ' Service Pack major version
        Dim wSPMinor As Short                        ' Service Pack minor version
        Dim wSuiteMask As Short                      ' Suite Bit Mask
        Dim bProductType As Byte                     ' Product Type described in the suite
        Dim bReserved As Byte
    End Structure

    '-----------------------------------------------------------------------------------------------------------------
    ' Class-Level APIs
    '-----------------------------------------------------------------------------------------------------------------
    'Returns the operating system version
    Private Declare Function GetOSVersion Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer
    'Returns the operating system extended version information
    Private Declare Function GetOSVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFOEX) As Integer
    'Verify the version information against the actual
    Private Declare Function VerifyVersionInfo Lib "kernel32" Alias "VerifyVersionInfoA" (ByRef lpVersionInformation As OSVERSIONINFOEX, ByVal dwTypeMask As Integer, ByVal dwlConditionMask As Decimal) As Integer
    Private Declare Function VerSetConditionMask Lib "kernel32" (ByVal ConditionMask As Decimal, ByVal TypeMask As Integer, ByVal Condition As Byte) As Decimal
    Private Declare Sub ZeroMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef dest As Integer, ByVal numBytes As Integer)

    '-----------------------------------------------------------------------------------------------------------------
    ' Class-Level Constants and Enums
    '-----------------------------------------------------------------------------------------------------------------
    ' Constants used to identify certain platform variables (16,32 bit windows)
    Private Const VER_PLATFORM_WIN32s As Integer = 0
    Private Const VER_PLATFORM_WIN32_WINDOWS As Integer = 1
    Private Const VER_PLATFORM_WIN32_NT As Integer = 2

    ' Constants used to identify suite on NT and Win2000
    Private Const VER_SUITE_SMALLBUSINESS As Integer = &H1
    Private Const VER_SUITE_ENTERPRISE As Integer = &H2
    Private Const VER_SUITE_BACKOFFICE As Integer = &H4
    Private Const VER_SUITE_COMMUNICATIONS As Integer = &H8
    Private Const VER_SUITE_TERMINAL As Integer = &H10
    Private Const VER_SUITE_SMALLBUSINESS_RESTRICTED As Integer = &H20
    Private Const VER_SUITE_EMBEDDEDNT As Integer = &H40
    Private Const VER_SUITE_DATACENTER As Integer = &H80
    Private Const VER_SUITE_SINGLEUSERTS As Integer = &H100

    'Constants used to identify the exact os type
    Private Const VER_NT_WORKSTATION As Integer = &H1
    Private Const VER_NT_DOMAIN_CONTROLLER As Integer = &H2
    Private Const VER_NT_SERVER As Integer = &H3

    ' Specify minimum requested version information (set corresp bit in SET_CONDITION_MASK below)
    Private Const VER_MINORVERSION As Integer = &H1
    Private Const VER_MAJORVERSION As Integer = &H2
    Private Const VER_BUILDNUMBER As Integer = &H4
    Private Const VER_PLATFORMID As Integer = &H8
    Private Const VER_SERVICEPACKMINOR As Integer = &H10
    Private Const VER_SERVICEPACKMAJOR As Integer = &H20
    Private Const VER_SUITENAME As Integer = &H40
    Private Const VER_PRODUCT_TYPE As Integer = &H80

    ' Constants that test the (OR, less than, less than equal, etc)
    Private Const VER_EQUAL As Short = 1
    Private Const VER_GREATER As Short = 2
    Private Const VER_GREATER_EQUAL As Short = 3
    Private Const VER_LESS As Short = 4
    Private Const VER_LESS_EQUAL As Short = 5
    Private Const VER_AND As Short = 6
    Private Const VER_OR As Short = 7
    Private Const VER_CONDITION_MASK As Short = 7
    Private Const VER_NUM_BITS_PER_CONDITION_MASK As Short = 3

    '-----------------------------------------------------------------------------------------------------------------
    ' Class-Level Member Variables
    '-----------------------------------------------------------------------------------------------------------------
    Private m_OS As OSType
    Private m_OSString() As String
    Private m_Major As Integer
    Private m_Minor As Integer
    Private m_BuildNumber As Integer
    Private m_SPMajor As Integer
    Private m_SPMinor As Integer
    Private m_PSSInfo As String
    Private m_IsVerifyAvailable As Boolean
    Private m_SupportsMultipleIISSites As Boolean
    Private m_SuiteType As SuiteType

    '-----------------------------------------------------------------------------------------------------------------
    ' Class-Level Enums and Properties
    '-----------------------------------------------------------------------------------------------------------------
    Private m_ProductType As ProductType
    Public ReadOnly Property OSProductType() As ProductType
        Get
            OSProductType = m_ProductType
        End Get
    End Property
    Public Enum OSType
        Win32s = 0
        Win95 = 1
        Win95OSR2 = 2
        Win98 = 3
        Win98R2 = 4
        WinME = 5
        WinNT3 = 6
        WinNT31 = 7
        WinNT35 = 8
        WinNT4 = 9
        Win2000 = 10
        Win2003 = 11
        Win2008 = 12
        WinVista = 13
        Win2008R2 = 14
        Win7 = 15
        WinDontKnow = 16
    End Enum
    Public Enum CheckOS
        Win9x = 0
        WinNT = 1
    End Enum
    Public Enum OSVerComparison
        ''' <summary>
        ''' These values are the native condition codes. CheckVersion passes them straight to
        ''' VerSetConditionMask.
        ''' </summary>
        Less = VER_LESS
        LessOrEqual = VER_LESS_EQUAL
        Equal = VER_EQUAL
        GreaterOrEqual = VER_GREATER_EQUAL
        Greater = VER_GREATER
    End Enum
    ''' <summary>
    ''' These values are the native suite bits, so a wSuiteMask value can be stored here directly
    ''' and tested with And.
    ''' </summary>
    Public Enum SuiteType
        SuiteUnSupported = 0
        SuiteBackOffice = VER_SUITE_BACKOFFICE
        SuiteDataCenterServer = VER_SUITE_DATACENTER
        SuiteAdvancedServer = VER_SUITE_ENTERPRISE
        SuiteSmallBusinessServer = VER_SUITE_SMALLBUSINESS
        SuiteSmallBusinessRestricted = VER_SUITE_SMALLBUSINESS_RESTRICTED
        SuiteTerminalServices = VER_SUITE_TERMINAL
        _SuiteCommunications = VER_SUITE_COMMUNICATIONS
        _SuiteEmbeddedNT = VER_SUITE_EMBEDDEDNT
        _SuiteSingleUser = VER_SUITE_SINGLEUSERTS
    End Enum
    Public Enum ProductType
        OSTypeUnSupported = 0
        OSTypeWorkStation = VER_NT_WORKSTATION
        OSTypeDomainController = VER_NT_DOMAIN_CONTROLLER
        OSTypeServer = VER_NT_SERVER
    End Enum

    '-----------------------------------------------------------------------------------------------------------------
    ' Class-Level Methods
    '-----------------------------------------------------------------------------------------------------------------
    Private Sub Class_Initialize_Renamed()
        Dim osvi As OSVERSIONINFO
        Dim osviEx As OSVERSIONINFOEX
        Dim ret As Integer
        Dim loop1 As Integer

        osvi = New OSVERSIONINFO
        osviEx = New OSVERSIONINFOEX

        ' Initialize our OS string array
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

        'Set the structure size of both the standard & extended structure calls
        osvi.dwOSVersionInfoSize = Runtime.InteropServices.Marshal.SizeOf(GetType(OSVERSIONINFO))
        ' Both size fields must be set before the calls below, because GetVersionEx reads
        ' dwOSVersionInfoSize to decide whether to fill the basic or the extended layout.
        osviEx.dwOSVersionInfoSize = Runtime.InteropServices.Marshal.SizeOf(GetType(OSVERSIONINFOEX))
        'Get the first traditional OS Version information
        With Environment.OSVersion
            osvi.dwPlatformId = .Platform : osvi.dwMajorVersion = .Version.Major : osvi.dwMinorVersion = .Version.Minor
            osvi.dwBuildNumber = .Version.Build : osvi.szCSDVersion = .ServicePack.ToCharArray() : ret = 1
        End With
        ' Are we on NT 5 or above? (second digit determines the product)
        If osvi.dwPlatformId = VER_PLATFORM_WIN32_NT And osvi.dwMajorVersion >= 5 Then
            ' We are on XP or later, so get the extended info
            GetOSVersionEx(osviEx)

            m_Major = osviEx.dwMajorVersion
            m_Minor = osviEx.dwMinorVersion
            m_BuildNumber = osviEx.dwBuildNumber
            m_SPMajor = osviEx.wSPMajor
            m_SPMinor = osviEx.wSPMinor

            ' Build the PSS info string
            m_PSSInfo = New String(osviEx.szCSDVersion)
            ' Clean up remaining characters after the null terminator
            If Len(m_PSSInfo) > 0 Then
                ' szCSDVersion is a fixed 128-character buffer. Only the text before the first
                ' null is kept, so an all-null buffer gives an empty string.
                If InStr(m_PSSInfo, vbNullChar) > 0 Then
                    m_PSSInfo = Left(m_PSSInfo, InStr(m_PSSInfo, vbNullChar) - 1)
                End If
            End If

            ' Set a flag for Verify call check
            m_IsVerifyAvailable = True

            ' Get the product and suite type
            m_ProductType = osviEx.bProductType
            m_SuiteType = osviEx.wSuiteMask

            ' Major version 10 is folded into 6.3 so it reaches the 6.x mapping below. For
            ' example, 10.0 on a workstation becomes 6.3 and maps to Win7, and OSMajorVersion and
            ' OSMinorVersion then return 6 and 3, not 10 and 0.
            If m_Major = 10 Then
                m_Major = 6
                m_Minor = 3
            End If

            ' Set the OS based on the version, yes we limit our OS support - YAY!
            If m_Major >= 6 Then
                ' Minors 1, 2 and 3 all map to Win7 or Win2008R2 by product type. Any other minor
                ' maps to Win2008R2 whatever the product type.
                Select Case m_Minor
                    Case 0 ' Vista, Windows Server 2008
                        If m_ProductType = ProductType.OSTypeWorkStation Then
                            m_OS = OSType.WinVista
                        Else
                            m_OS = OSType.Win2008
                        End If

                    Case 1 ' Windows Server 2008r2, Windows 7
                        If m_ProductType = ProductType.OSTypeWorkStation Then
                            m_OS = OSType.Win7
                        Else
                            m_OS = OSType.Win2008R2
                        End If

                    Case 2 ' Windows Server 2008r2, Windows 7
                        If m_ProductType = ProductType.OSTypeWorkStation Then
                            m_OS = OSType.Win7
                        Else
                            m_OS = OSType.Win2008R2
                        End If

                    Case 3 ' Windows Server 2008r2, Windows 7
                        If m_ProductType = ProductType.OSTypeWorkStation Then
                            m_OS = OSType.Win7
                        Else
                            m_OS = OSType.Win2008R2
                        End If

                    Case Else
                        m_OS = OSType.Win2008R2

                End Select
            Else
                ' Check for the server type
                If m_Minor = 2 Then
                    m_OS = OSType.Win2003
                Else
                    m_OS = OSType.Win2000
                End If
            End If
        Else
            ' We're not on NT 5, so build the info we can get from the standard version call
            m_Major = osvi.dwMajorVersion
            m_Minor = osvi.dwMinorVersion
            m_BuildNumber = osvi.dwBuildNumber

            ' Build the PSS info string
            m_PSSInfo = New String(osvi.szCSDVersion)

            ' Set a flag for Verify call check
            m_IsVerifyAvailable = False

            ' Set undeterminable values
            m_ProductType = ProductType.OSTypeUnSupported
            m_SuiteType = SuiteType.SuiteUnSupported

            ' Clean up remaining characters after the null terminator
            If Len(m_PSSInfo) > 0 Then
                If InStr(m_PSSInfo, vbNullChar) > 0 Then
                    m_PSSInfo = Left(m_PSSInfo, InStr(m_PSSInfo, vbNullChar) - 1)
                End If
            End If

            Select Case osvi.dwPlatformId

                Case VER_PLATFORM_WIN32_WINDOWS : 'We're on Win95 - WinME
                    ' On this platform only the low word of dwBuildNumber is kept as the build, so
                    ' a value of &H00030005 gives 5 before the 950 and 1998 comparisons.
                    m_BuildNumber = LOWORD(m_BuildNumber)
                    If (m_Major = 4 And m_Minor = 0) Then
                        If m_BuildNumber = 950 Then
                            m_OS = OSType.Win95
                        Else
                            m_OS = OSType.Win95OSR2
                        End If
                    ElseIf (m_Major = 4 And m_Minor = 10) Then
                        If m_BuildNumber = 1998 Then
                            m_OS = OSType.Win98
                        Else
                            m_OS = OSType.Win98R2
                        End If
                    ElseIf (m_Major >= 4 And m_Minor > 10) Then
                        m_OS = OSType.WinME
                    End If

                Case VER_PLATFORM_WIN32_NT
                    ' Check to determine which version of NT this is running
                    If (m_Major = 3 And m_Minor = 0) Then
                        m_OS = OSType.WinNT3
                    ElseIf (m_Major = 3 And m_Minor = 1) Then
                        m_OS = OSType.WinNT31
                    ElseIf (m_Major = 4) Then
                        m_OS = OSType.WinNT4
                    End If
                    ' Determine which service pack is installed
                    ' Service pack info is returned in standard versioning as
                    ' Text:  "Service Pack 6" etc
                    m_BuildNumber = m_BuildNumber And &HFFFF%
                    ' This takes the lowest digit from 1 to 6 found anywhere in the CSD text.
                    ' "Service Pack 3" gives 3, and text with no such digit leaves m_SPMajor at 0.
                    For loop1 = 1 To 6
                        If InStr(m_PSSInfo, Trim(Str(loop1))) > 0 Then
                            m_SPMajor = loop1
                            Exit For
                        End If
                    Next
                    ' Setup a special case, as the loop will not pick this up correctly
                    If InStr(m_PSSInfo, "6a") > 0 Then
                        m_SPMajor = 6
                        m_SPMinor = 1
                    End If

                Case Else
                    m_OS = OSType.Win32s

            End Select
        End If

    End Sub

    Public Function OSEnum() As OSType

        OSEnum = m_OS

    End Function

    Public Function OSName() As String

        ' m_OS is used directly as an index, so every OSType value needs a matching slot in
        ' m_OSString.
        OSName = m_OSString(m_OS)

    End Function

    Public Function OSMajorVersion() As Integer

        OSMajorVersion = m_Major

    End Function

    Public Function OSMinorVersion() As Integer

        OSMinorVersion = m_Minor

    End Function

    Public Function OSSPMajorVersion() As Integer

        OSSPMajorVersion = m_SPMajor

    End Function

    Public Function OSSPMinorVersion() As Integer

        OSSPMinorVersion = m_SPMinor

    End Function

    Public Function OSBuildNumber() As Integer

        OSBuildNumber = m_BuildNumber

    End Function

    Public Function PSSInfo() As String

        PSSInfo = m_PSSInfo

    End Function

    Public ReadOnly Property IsNT() As Boolean

        Get
            ' This depends on enum order. Every value from WinNT3 upward, including WinDontKnow,
            ' counts as NT.
            IsNT = m_OS >= OSType.WinNT3
        End Get

    End Property

    Public ReadOnly Property IsNT4() As Boolean

        Get
            IsNT4 = m_OS = OSType.WinNT4
        End Get

    End Property

    Public ReadOnly Property IsPostWin2K() As Boolean

        Get
            ' This also depends on enum order. Win2003 and above, plus WinDontKnow, are true.
            IsPostWin2K = m_OS > OSType.Win2000
        End Get

    End Property

    Public ReadOnly Property IsWin2KOrLater() As Boolean

        Get
            ' Only Win2000, Win2003 and Win2008 return True. Vista, Win7 and Win2008R2 return
            ' False.
            IsWin2KOrLater = m_OS = OSType.Win2000 Or m_OS = OSType.Win2003 Or m_OS = OSType.Win2008
        End Get

    End Property

    Public ReadOnly Property IsWin2K3() As Boolean

        Get
            ' This is true for Win2003 and also for Win2008R2.
            IsWin2K3 = m_OS = OSType.Win2003 Or m_OS = OSType.Win2008R2
        End Get

    End Property

    Public ReadOnly Property IsWin2K8() As Boolean

        Get
            IsWin2K8 = m_OS = OSType.Win2008
        End Get

    End Property

    Public ReadOnly Property IsWin7() As Boolean

        Get
            IsWin7 = m_OS = OSType.Win7
        End Get

    End Property

    Public ReadOnly Property IsWindowsV6orLater() As Boolean

        Get
            ' WinDontKnow is counted as version 6 or later.
            IsWindowsV6orLater = m_OS = OSType.WinVista Or m_OS = OSType.Win7 Or m_OS = OSType.Win2008 Or m_OS = OSType.Win2008R2 Or m_OS = OSType.WinDontKnow
        End Get

    End Property

    Public ReadOnly Property IsVistaOrLater() As Boolean

        Get
            ' Win2008 (12) sorts below WinVista (13), so it gives False here.
            IsVistaOrLater = m_OS >= OSType.WinVista
        End Get

    End Property

    Public ReadOnly Property SupportsMultipleIISSites() As Boolean

        Get
            ' On platforms before NT 5, m_ProductType is OSTypeUnSupported, which is not
            ' workstation, so this returns True there.
            SupportsMultipleIISSites = (m_ProductType <> ProductType.OSTypeWorkStation) Or m_OS = OSType.Win7 Or m_OS = OSType.WinVista
        End Get

    End Property

    Public ReadOnly Property SupportsVerify() As Boolean

        Get
            SupportsVerify = m_IsVerifyAvailable
        End Get

    End Property

    Public ReadOnly Property OSSuiteType() As SuiteType

        Get
            OSSuiteType = m_SuiteType
        End Get

    End Property

    ''' <summary>
    ''' A negative version argument means that field is not compared. In the fallback branch the
    ''' major version is always compared, and SPMajor and SPMinor are ignored.
    ''' </summary>
    Public Function CheckVersion(ByVal CheckType As OSVerComparison, ByVal MajorVersion As Integer, ByVal MinorVersion As Integer, Optional ByRef BuildNumber As Integer = -1, Optional ByRef SPMajor As Integer = -1, Optional ByRef SPMinor As Integer = -1) As Boolean
        ' Short version of Verify version, ignores minor params, permits only true for less than or equal to...
        ' Now uses the Verify function if the OS will support it.
        Dim lRet As Integer
        Dim dwTypeMask As Integer
        Dim dwlConditionMask As Decimal
        Dim osvi As OSVERSIONINFOEX
        Dim retbool As Boolean = False

        ' Initialize the structure
        osvi = New OSVERSIONINFOEX

        ' The fallback is used only when the constructor saw a platform older than NT 5. It
        ' compares the values captured at construction against the arguments one field at a time.
        If Not m_IsVerifyAvailable Then

            Select Case CheckType
                ' Not using the Verify method, so approximate by reversing (Windows 95/NT4)
                Case OSVerComparison.Greater
                    retbool = m_Major > MajorVersion
                    If Not retbool Then
                        retbool = m_Major = MajorVersion
                        If retbool Then
                            ' Major versions are the sme, compare the minor
                            If MinorVersion >= 0 Then
                                retbool = m_Minor > MinorVersion
                                If Not retbool Then
                                    retbool = m_Minor = MinorVersion
                                    If retbool Then
                                        'Major and Minor versions are the same, check the build number
                                        If BuildNumber >= 0 Then
                                            retbool = m_BuildNumber > BuildNumber
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                Case OSVerComparison.GreaterOrEqual
                    retbool = m_Major >= MajorVersion
                    If retbool Then
                        ' Major versions are the sme, compare the minor
                        If MinorVersion >= 0 Then
                            retbool = m_Minor >= MinorVersion
                            If retbool Then
                                'Major and Minor versions are the same, check the build number
                                If BuildNumber >= 0 Then
                                    retbool = m_BuildNumber >= BuildNumber
                                End If
                            End If
                        End If
                    End If

                Case OSVerComparison.Equal
                    retbool = m_Major = MajorVersion
                    If retbool Then
                        ' Major versions are the sme, compare the minor
                        If MinorVersion >= 0 Then
                            retbool = m_Minor = MinorVersion
                            If retbool Then
                                'Major and Minor versions are the same, check the build number
                                If BuildNumber >= 0 Then
                                    retbool = m_BuildNumber = BuildNumber
                                End If
                            End If
                        End If
                    End If

                Case OSVerComparison.LessOrEqual
                    retbool = m_Major < MajorVersion
                    If Not retbool Then
                        retbool = m_Major = MajorVersion
                        If retbool Then
                            ' Major versions are the sme, compare the minor
                            If MinorVersion >= 0 Then
                                retbool = m_Minor < MinorVersion
                                If Not retbool Then
                                    retbool = m_Minor = MinorVersion
                                    If retbool Then
                                        'Major and Minor versions are the same, check the build number
                                        If BuildNumber >= 0 Then
                                            retbool = m_BuildNumber <= BuildNumber
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                Case OSVerComparison.Less
                    retbool = m_Major < MajorVersion
                    If Not retbool Then
                        retbool = m_Major = MajorVersion
                        If retbool Then
                            ' Major versions are the sme, compare the minor
                            If MinorVersion >= 0 Then
                                retbool = m_Minor < MinorVersion
                                If Not retbool Then
                                    retbool = m_Minor = MinorVersion
                                    If retbool Then
                                        'Major and Minor versions are the same, check the build number
                                        If BuildNumber >= 0 Then
                                            retbool = m_BuildNumber < BuildNumber
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

            End Select

        Else
            'Set the structure size and version info values
            osvi.dwOSVersionInfoSize = Runtime.InteropServices.Marshal.SizeOf(GetType(OSVERSIONINFOEX))

            ' Every field that is set gets the same CheckType condition, and dwTypeMask must name
            ' exactly the fields added to dwlConditionMask.
            If MajorVersion >= 0 Then
                osvi.dwMajorVersion = MajorVersion
                ' The first field starts dwTypeMask with a plain assignment. Later fields Or their
                ' bit into it.
                dwlConditionMask = VerSetConditionMask(dwlConditionMask, VER_MAJORVERSION, CheckType)
                dwTypeMask = VER_MAJORVERSION
            End If
            If MinorVersion >= 0 Then
                osvi.dwMinorVersion = MinorVersion
                dwlConditionMask = VerSetConditionMask(dwlConditionMask, VER_MINORVERSION, CheckType)
                dwTypeMask = dwTypeMask Or VER_MINORVERSION
            End If
            If BuildNumber >= 0 Then
                osvi.dwBuildNumber = BuildNumber
                dwlConditionMask = VerSetConditionMask(dwlConditionMask, VER_BUILDNUMBER, CheckType)
                dwTypeMask = dwTypeMask Or VER_BUILDNUMBER
            End If
            If SPMajor >= 0 Then
                osvi.wSPMajor = SPMajor
                dwlConditionMask = VerSetConditionMask(dwlConditionMask, VER_SERVICEPACKMAJOR, CheckType)
                dwTypeMask = dwTypeMask Or VER_SERVICEPACKMAJOR
            End If
            If SPMinor >= 0 Then
                osvi.wSPMinor = SPMinor
                dwlConditionMask = VerSetConditionMask(dwlConditionMask, VER_SERVICEPACKMINOR, CheckType)
                dwTypeMask = dwTypeMask Or VER_SERVICEPACKMINOR
            End If

            'Run the test and return the result
            lRet = VerifyVersionInfo(osvi, dwTypeMask, dwlConditionMask)
            retbool = (lRet <> 0)
        End If

        CheckVersion = retbool

    End Function

    ''' <summary>
    ''' Suites are bit flags that combine with Or. Passing SuiteAdvancedServer Or
    ''' SuiteTerminalServices (&amp;H12) asks about both.
    ''' </summary>
    Public Function CheckSuites(ByRef chkSuitesInstalled As SuiteType, Optional ByRef AllSuitesInstalled As Boolean = False) As Boolean
        ' Check for the presence of installed suites. If AllSuitesInstalled is true
        ' then use the bitwise OR of the chkSuitesInstalled to verify that all are installed.
        Dim dwTypeMask As Integer
        Dim lRet As Integer
        Dim osvi As OSVERSIONINFOEX
        Dim dwlConditionMask As Decimal

        ' Initialize the structure
        osvi = New OSVERSIONINFOEX

        'Only work this on XP or Later
        If Not m_IsVerifyAvailable Then
            ' Before NT 5 no suite information was captured, so the answer is always False there.
            CheckSuites = False
        Else
            'Set the structure size and version info values
            osvi.dwOSVersionInfoSize = Runtime.InteropServices.Marshal.SizeOf(GetType(OSVERSIONINFOEX))

            ' With a value of 0 or less, no suite condition is added and dwTypeMask stays 0.
            If chkSuitesInstalled > 0 Then
                ' Add the suites that the system MUST have installed
                osvi.wSuiteMask = chkSuitesInstalled
                ' VER_AND requires every requested suite bit to be installed. VER_OR is satisfied
                ' by any one of them.
                dwlConditionMask = VerSetConditionMask(dwlConditionMask, VER_SUITENAME, IIf(AllSuitesInstalled, VER_AND, VER_OR))
                dwTypeMask = dwTypeMask Or VER_SUITENAME
            End If

            ' Run the test and return the result
            lRet = VerifyVersionInfo(osvi, dwTypeMask, dwlConditionMask)
            CheckSuites = (lRet <> 0)
        End If

    End Function

    ''' <summary>
    ''' This keeps the low 16 bits when they are 32767 or less: &amp;H00030005 gives 5. When they
    ''' are above that, &amp;H10000 is subtracted, so &amp;H0000FFFF gives -1.
    ''' </summary>
    Private Function LOWORD(ByVal lData As Integer) As Integer

        If (lData And &HFFFF%) > 32767 Then
            lData = lData - &H10000
        Else
            lData = lData And &HFFFF%
        End If

        LOWORD = lData

    End Function
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
