' Wraps one postoffice record (name, status and account) and sends each lookup, find, add, edit
' and remove either to a configuration provider object or, when the provider platform reports
' PLATFORM_LINUX, to native calls that exchange a fixed-layout structure by reference. Callers set
' Name, Status and Account, call an operation, and then read the same properties back. The
' properties are therefore both the input (a filter or new values) and the output (the found or
' stored record). Enumeration is FindFirstPostoffice followed by repeated FindNextPostoffice on
' the same object. Shared helpers read registry settings and per-postoffice options through
' SystemOption.
Imports System.Runtime.InteropServices
Imports CylaTia.Administration.Providers

Namespace Administration
<ClsCompliant(True)> Public Class Postoffice
    Inherits ProviderAdapterBase
    ''' <summary>
    ''' Each native call takes the structure by reference, so the library can read the filter fields
    ''' and write a record back into the same instance. The integer it returns is passed straight to
    ''' callers as the method's return code.
    ''' </summary>
    Private Declare Function PostofficeGet Lib "MEAIPO.DLL" (ByRef lpPostoffice As IPOSTOFFICETYPE) As Integer
    Private Declare Function PostofficeFindFirst Lib "MEAIPO.DLL" (ByRef lpPostoffice As IPOSTOFFICETYPE) As Integer
    Private Declare Function PostofficeFindNext Lib "MEAIPO.DLL" (ByRef lpPostoffice As IPOSTOFFICETYPE) As Integer
    Private Declare Function PostofficeAdd Lib "MEAIPO.DLL" (ByRef lpPostoffice As IPOSTOFFICETYPE) As Integer
    Private Declare Function PostofficeEdit Lib "MEAIPO.DLL" (ByRef TargetPostoffice As IPOSTOFFICETYPE, ByRef NewPostoffice As IPOSTOFFICETYPE) As Integer
    Private Declare Function PostofficeRemove Lib "MEAIPO.DLL" (ByRef lpPostoffice As IPOSTOFFICETYPE) As Integer
    Private Declare Function SetCurrentHost Lib "MEAIPO.DLL" (ByVal CurrentHost As String) As Integer

    ''' <summary>
    ''' Layout handed to the native library. Each string is marshalled as an inline 128-character
    ''' buffer rather than a pointer, so longer values are cut to fit. Status travels as a 32-bit
    ''' Integer, while the Status property is Long.
    ''' </summary>
    Private Structure IPOSTOFFICETYPE
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public Name As String
        Public Status As Integer
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public Account As String
    End Structure

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates the provider lazily and only once. Host is read at that moment, so changing Host
    ''' after the first provider-backed call leaves the existing provider pointed at the earlier
    ''' host.
    ''' </summary>
    Public Overrides Sub ProviderInit()
        If (ProviderObject Is Nothing) = True Then
            ProviderObject = New Configuration.Providers.Postoffice(Host)
        End If
    End Sub

    ''' <summary>
    ''' Builds the filter from the current properties. An empty Account or Name, and a Status of -1,
    ''' each add no rule and so match any value. When no rule is added the result is Nothing rather
    ''' than an empty set. For example, Name "main", Account "" and Status -1 yield a single rule on
    ''' Name.
    ''' </summary>
    Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
        Dim Rules As Configuration.AdapterBase.ColumnMatchingRules

        Rules = New Configuration.AdapterBase.ColumnMatchingRules
        If (String.IsNullOrEmpty(Account) = False) Then
            Rules.AddRule(Configuration.Providers.Postoffice.PostofficeProviderColumns.Account, Account, False, True, False)
        End If
        If (String.IsNullOrEmpty(Name) = False) Then
            Rules.AddRule(Configuration.Providers.Postoffice.PostofficeProviderColumns.Name, Name, False, True, False)
        End If
        If (Status <> -1) Then
            Rules.AddRule(Configuration.Providers.Postoffice.PostofficeProviderColumns.Status, Status, False, True)
        End If
        If (Rules.Count = 0) Then
            Rules = Nothing
        End If
        Return Rules
    End Function

    ''' <summary>
    ''' Copies the provider's current row into the properties, using "" and 0 as fallbacks. If any
    ''' read throws, it returns False with the earlier properties already overwritten; the find and
    ''' get methods below call it without checking the result.
    ''' </summary>
    Private Function GetProperties() As Boolean
        GetProperties = True

        Try
            Account = ProviderObject.GetPropertyAsString(Configuration.Providers.Postoffice.PostofficeProviderColumns.Account, "")
            Name = ProviderObject.GetPropertyAsString(Configuration.Providers.Postoffice.PostofficeProviderColumns.Name, "")
            Status = ProviderObject.GetPropertyAsInteger(Configuration.Providers.Postoffice.PostofficeProviderColumns.Status, 0)
        Catch e As Exception
            GetProperties = False
        End Try
    End Function

    ''' <summary>
    ''' Only the native path keeps a current host. On any other platform this returns success
    ''' without doing anything; on PLATFORM_LINUX the library's return code is passed through.
    ''' </summary>
    Public Function SetHost() As Integer
        If (ProviderPlatform.GetValue <> PLATFORMS.PLATFORM_LINUX) Then Return RETVAL_SUCCESS
        SetHost = SetCurrentHost(Host)
    End Function

    ''' <summary>
    ''' Shallow copy: strings and the provider reference are shared with the original.
    ''' ListPostoffices uses it to keep each row before the adapter's properties are reset.
    ''' </summary>
    Public Function Clone() As Postoffice
        Return CType(Me.MemberwiseClone, Postoffice)
    End Function

    Public Shared Function GetMailRootDirectory() As String
        ' A registry read error is cleared and reported as an empty string, the same result as an
        ' absent value.
        On Error GoTo NoDirectory
        GetMailRootDirectory = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root", "", "")
        Exit Function
NoDirectory:
        Err.Clear()
        On Error GoTo 0
        GetMailRootDirectory = ""
    End Function

    Public Shared Function GetConfigurationDirectory() As String
        ' Same fallback as GetMailRootDirectory. The Return leaves before the handler label, so
        ' the label is reached only through an error.
        On Error GoTo NoDirectory
        Return RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")
NoDirectory:
        Err.Clear()
        On Error GoTo 0
        Return ""
    End Function

    ''' <summary>
    ''' On the provider path, the rules from the current properties start a query and the first
    ''' match is loaded into the properties. On the native path, the properties go in as the filter
    ''' and whatever the library writes back replaces them, whatever the return code.
    ''' </summary>
    Public Function FindFirstPostoffice() As Integer
        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.FindFirst(GetMatchingRules())) Then
                GetProperties()
                Return RETVAL_SUCCESS
            Else
                Return RETVAL_ERROR
            End If
        Else
            Dim data As IPOSTOFFICETYPE
            data.Account = Account
            data.Name = Name
            data.Status = Status
            FindFirstPostoffice = PostofficeFindFirst(data)
            Account = data.Account
            Name = data.Name
            Status = data.Status
        End If
    End Function

    ''' <summary>
    ''' The provider path passes no rules, so this must follow a FindFirstPostoffice on the same
    ''' object. The native path again sends the current properties in and copies the result back.
    ''' </summary>
    Public Function FindNextPostoffice() As Integer
        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.FindNext()) Then
                GetProperties()
                Return RETVAL_SUCCESS
            Else
                Return RETVAL_ERROR
            End If
        Else
            Dim data As IPOSTOFFICETYPE
            data.Account = Account
            data.Name = Name
            data.Status = Status
            FindNextPostoffice = PostofficeFindNext(data)
            Account = data.Account
            Name = data.Name
            Status = data.Status
        End If
    End Function

    ''' <summary>
    ''' All three properties are written as they stand, including an empty Account or a Status of
    ''' -1. Unlike the filters, no value is treated as unset when adding.
    ''' </summary>
    Public Function AddPostoffice() As Integer
        Dim vals As Configuration.AdapterBase.ColumnValues
        Dim data As IPOSTOFFICETYPE

        If (ProviderPlatform.GetValue <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            vals = New Configuration.AdapterBase.ColumnValues
            vals.AddValue(Configuration.Providers.Postoffice.PostofficeProviderColumns.Account, Account, False, True)
            vals.AddValue(Configuration.Providers.Postoffice.PostofficeProviderColumns.Name, Name, False, True)
            vals.AddValue(Configuration.Providers.Postoffice.PostofficeProviderColumns.Status, Status, False, True)
            If (ProviderObject.Add(vals, True)) Then
                Return RETVAL_SUCCESS
            Else
                Return RETVAL_ERROR
            End If
        Else
            data.Account = Account
            data.Name = Name
            data.Status = Status
            AddPostoffice = PostofficeAdd(data)
            Account = data.Account
            Name = data.Name
            Status = data.Status
        End If
    End Function

    ''' <summary>
    ''' Reads a flag under the authentication provider key, with 0 when absent. GetDefaultPostoffice
    ''' treats only the value 1 as enabled.
    ''' </summary>
    Public Shared Function GetDefaultPostofficeStatus() As Integer
        GetDefaultPostofficeStatus = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Default Account Enabled", 0L, "")
    End Function

    ''' <summary>
    ''' Any flag other than 1, for example 0 or 2, yields an empty name without reading the Default
    ''' Account value.
    ''' </summary>
    Public Shared Function GetDefaultPostoffice() As String
        If (GetDefaultPostofficeStatus() = 1) Then
            GetDefaultPostoffice = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Default Account", "", "")
        Else
            GetDefaultPostoffice = ""
        End If
    End Function

    ''' <summary>
    ''' Unlike the Find methods, this closes the provider's query connection after the lookup,
    ''' whether or not a match was found.
    ''' </summary>
    Public Function GetPostoffice() As Integer
        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.GetFirst(GetMatchingRules())) Then
                GetProperties()
                GetPostoffice = RETVAL_SUCCESS
            Else
                GetPostoffice = RETVAL_ERROR
            End If
            ProviderObject.QueryConnectionClose()
        Else
            Dim data As IPOSTOFFICETYPE
            data.Account = Account
            data.Name = Name
            data.Status = Status
            GetPostoffice = PostofficeGet(data)
            Account = data.Account
            Name = data.Name
            Status = data.Status
        End If
    End Function

    ''' <summary>
    ''' Rows are chosen by the rules built from the current properties. With empty Account and Name
    ''' and a Status of -1, those rules are Nothing when passed to Delete. The native path copies
    ''' the structure back into the properties afterwards.
    ''' </summary>
    Public Function RemovePostoffice() As Integer
        If (ProviderPlatform.GetValue <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            If (ProviderObject.Delete(GetMatchingRules(), False, True)) Then
                Return RETVAL_SUCCESS
            Else
                Return RETVAL_ERROR
            End If
        Else
            Dim data As IPOSTOFFICETYPE
            data.Account = Account
            data.Name = Name
            data.Status = Status
            RemovePostoffice = PostofficeRemove(data)
            Account = data.Account
            Name = data.Name
            Status = data.Status
        End If
    End Function

    ''' <summary>
    ''' On the provider path, the three new values are written to rows matching the current
    ''' properties. On the native path, the current record and the new one go as two separate
    ''' structures. NewStatus is Long and is narrowed to Integer for the native structure.
    ''' </summary>
    Public Function EditPostoffice(ByVal NewName As String, ByVal NewStatus As Long, ByVal NewAccount As String) As Integer
        Dim vals As Configuration.AdapterBase.ColumnValues
        Dim NewData As IPOSTOFFICETYPE
        Dim data As IPOSTOFFICETYPE

        If (ProviderPlatform.GetValue() <> PLATFORMS.PLATFORM_LINUX) Then
            ProviderInit()
            vals = New Configuration.AdapterBase.ColumnValues
            vals.AddValue(Configuration.Providers.Postoffice.PostofficeProviderColumns.Account, NewAccount, False, True)
            vals.AddValue(Configuration.Providers.Postoffice.PostofficeProviderColumns.Name, NewName, False, True)
            vals.AddValue(Configuration.Providers.Postoffice.PostofficeProviderColumns.Status, NewStatus, False, True)
            If (ProviderObject.Edit(GetMatchingRules(), vals, True)) Then
                EditPostoffice = RETVAL_SUCCESS
            Else
                EditPostoffice = RETVAL_ERROR
            End If
        Else
            data.Account = Account
            data.Name = Name
            data.Status = Status
            NewData.Account = NewAccount
            NewData.Name = NewName
            NewData.Status = NewStatus
            EditPostoffice = PostofficeEdit(data, NewData)
        End If

        ' Both branches meet here. Only on RETVAL_SUCCESS do the properties take the new values,
        ' so after a failure the object still describes the old record.
        If EditPostoffice = RETVAL_SUCCESS Then
            Account = NewAccount
            Name = NewName
            Status = NewStatus
        End If
    End Function

    ''' <summary>
    ''' Serialized under the element names NAME, STATUS and ACCOUNT; Host is excluded from XML.
    ''' </summary>
    <Xml.Serialization.XmlElement(ElementName:="NAME")> Public Property Name() As String
    <Xml.Serialization.XmlElement(ElementName:="STATUS")> Public Property Status() As Long
    <Xml.Serialization.XmlElement(ElementName:="ACCOUNT")> Public Property Account() As String

    <Xml.Serialization.XmlIgnore()> Public Property Host() As String

    ''' <summary>
    ''' Filters by name only (Account empty, Status -1). Any result other than RETVAL_ERROR counts
    ''' as existing, so a native return code that is neither success nor error also yields True.
    ''' </summary>
    Public Shared Function PostofficeExists(ByVal PostofficeName As String) As Boolean
        Dim adap As Postoffice
        Dim retcode As Boolean = False

        adap = New Postoffice
        With adap
            .Account = ""
            .Status = -1
            .Name = PostofficeName
            retcode = (.GetPostoffice() <> RETVAL_ERROR)
        End With
        adap = Nothing

        Return retcode
    End Function

    ''' <summary>
    ''' One adapter serves as the cursor and is cloned after each successful step. Its properties
    ''' are reset to the empty filter before each FindNextPostoffice, because the native path sends
    ''' them in as the filter and would otherwise pass the last row's values. An empty list means no
    ''' first match was found.
    ''' </summary>
    Public Shared Function ListPostoffices() As List(Of Postoffice)
        Dim adap As Postoffice
        Dim postoffices As List(Of Postoffice)
        postoffices = New List(Of Postoffice)
        adap = New Postoffice()
        adap.Account = ""
        adap.Status = -1
        adap.Name = ""
        If (adap.FindFirstPostoffice() = RETVAL_SUCCESS) Then
            Do
                postoffices.Add(adap.Clone())
                adap.Account = ""
                adap.Status = -1
                adap.Name = ""
            Loop While (adap.FindNextPostoffice() = RETVAL_SUCCESS)
        End If
        adap = Nothing
        Return postoffices
    End Function

    ' Set a postoffice string value
    Public Shared Function SetPostofficeStringValue(ByVal PostofficeName As String, ByVal ValueName As String, ByVal sValue As String) As Boolean
        Using config As New SystemOption()
            config.Scope = 1
            config.Query = PostofficeName
            config.ValueName = ValueName
            config.Value = sValue
            SetPostofficeStringValue = (config.SetOption() = RETVAL_SUCCESS)
            sValue = config.Value
        End Using
    End Function

    ' Get the value for a postoffice string value
    ' If the "sHost" parameter is specified then the registry (or database) for the specified host is used. Otherwise
    ' the registry of the local computer is used.
    Public Shared Function GetPostofficeStringValue(ByVal PostofficeName As String, ByVal ValueName As String, Optional ByVal DefaultValue As String = "", Optional ByVal sHost As String = "") As String
        ' SetHost runs before the query so the option object targets sHost. A value that comes
        ' back Nothing or empty is replaced by DefaultValue, so an option stored as "" cannot be
        ' told apart from one that is absent.
        Dim retVal As String = ""
        Using config As New SystemOption
            config.Host = sHost
            config.SetHost()
            config.Scope = 1
            config.Query = PostofficeName
            config.ValueName = ValueName
            config.GetOption()
            retVal = config.Value
        End Using

        If (String.IsNullOrEmpty(retVal)) Then
            retVal = DefaultValue
        End If

        GetPostofficeStringValue = retVal
    End Function
End Class
End Namespace
