' Answers licensing and edition questions for the rest of the program from two sources: a product
' code, and a grant check by service id. The product code is read through modConfig, or straight
' from the registry. Its last two decimal digits give the version and its hundreds give the
' edition. Service and feature ids pass through GrantedLicense into LicenseGranted, and only a
' result of 1 counts as granted. Some switches also need a registry status value of exactly 1. The
' iLicensing enum re-exports chosen service constants under feature names, so its values are the
' service ids themselves.
Namespace Administration
''' <summary>
''' CylaTia Product Licensing Information
''' </summary>

''' <summary>
''' Service ids that Licensing.GrantedLicense checks for mailbox features.
''' </summary>
Public Enum iLicensing
    POP_Retrieval = Licensing.gcMME_SERVICE_POPC
    ''' <summary>
    ''' This resolves to 10500, the same id as gcMME_SERVICE_IMAP, so it asks for the same grant as
    ''' that service.
    ''' </summary>
    ReportAsSpam = Licensing.gcMME_SERVICE_WEBMAIL_REPORTASSPAM
    Scheduling = Licensing.gcMME_SERVICE_CALENDAR
    SpamFiltering = Licensing.gcMME_SERVICE_WEBMAIL_SPAMRULES
    Publishing = Licensing.gcMME_SERVICE_CALENDAR_PUBLISHING
    Contacts = Licensing.gcMME_SERVICE_WEBMAIL_CONTACTS
    FileStore = Licensing.gcMME_SERVICE_FILESTORE
    SyncMLService = Licensing.gcMME_SERVICE_SYNCML
End Enum

''' <summary>
''' Every member except GetProductEdition is Shared, so callers need an instance only for that one
''' method.
''' </summary>
Public Class Licensing
    'License Ids
    Public Const gcME_LICENSE_EVALUATION As Long = 0
    Public Const gcME_LICENSE_PERPETUAL As Long = 1
    Public Const gcME_LICENSE_SUBSCRIPTION As Long = 2
    Public Const gcME_LICENSE_WEBMAIL As Long = 3
    Public Const gcME_LICENSE_EXPIRED_RECENT As Long = 4
    Public Const gcME_LICENSE_BADPRODUCT As Long = -1
    Public Const gcME_LICENSE_BADVERSION As Long = -2
    Public Const gcME_LICENSE_BADNODE As Long = -3
    Public Const gcME_LICENSE_BADCPU As Long = -4
    Public Const gcME_LICENSE_EXPIRED As Long = -5

    'Service constants
    Public Const gcMME_SERVICE_WEBMAIL As Long = 10100
    Public Const gcMME_SERVICE_WEBMAIL_ATTACHMENTS As Long = 10101
    Public Const gcMME_SERVICE_WEBADMIN As Long = 10200
    Public Const gcMME_SERVICE_SMTP As Long = 10300
    Public Const gcMME_SERVICE_POP As Long = 10400
    Public Const gcMME_SERVICE_POPC As Long = 11200
    Public Const gcMME_SERVICE_IMAP As Long = 10500
    Public Const gcMME_SERVICE_LS As Long = 10600
    Public Const gcMME_SERVICE_MTA As Long = 10700
    Public Const gcMME_SERVICE_MTA_FILTERS As Long = 10701
    Public Const gcMME_SERVICE_HTTP As Long = 10800
    Public Const gcMME_SERVICE_MAPI As Long = 10900
    Public Const gcMME_SERVICE_PO As Long = 11100
    Public Const gcMME_SERVICE_RADMS As Long = 11300
    Public Const gcMME_SERVICE_COLLABORATION As Long = 11400
    ''' <summary>
    ''' Shares the value 10701 with gcMME_SERVICE_MTA_FILTERS, so both constants ask for the same
    ''' grant.
    ''' </summary>
    Public Const gcMME_SERVICE_BANNERS As Long = 10701
    Public Const gcMME_SERVICE_FILESTORE As Long = 11600
    'Feature based
    Public Const gcMME_SERVICE_WEBMAIL_CONTACTS As Long = 10104
    ''' <summary>
    ''' These four constants, and the report-as-spam one below, all equal gcMME_SERVICE_IMAP
    ''' (10500), so checking any of them asks for the same grant.
    ''' </summary>
    Public Const gcMME_SERVICE_AUTORESPONDERS As Long = 10500
    Public Const gcMME_SERVICE_MAILBOXREDIRECTION As Long = 10500
    Public Const gcMME_SERVICE_WEBMAIL_AUTOSIGNATURE As Long = 10500
    Public Const gcMME_SERVICE_WEBMAIL_SPELLCHECKING As Long = 10500
    Public Const gcMME_SERVICE_WEBMAIL_TASKS As Long = 10102
    Public Const gcMME_SERVICE_WEBMAIL_REPORTASSPAM As Long = 10500 'legacy code linking
    Public Const gcMME_SERVICE_WEBMAIL_SPAMRULES As Long = 10105
    Public Const gcMME_SERVICE_SYNCML As Long = 12300
    Public Const gcMME_SERVICE_WEBMAIL_V6 As Long = 13100
    Public Const gcMME_SERVICE_WEBMAIL_EMBED_YOUTUBE_VIDEOS As Long = 13101
    Public Const gcMME_SERVICE_WEBMAIL_MEDIA_PLAYER As Long = 13102
    Public Const gcMME_SERVICE_WEBMAIL_EXPORT_CONTACTS As Long = 13103
    Public Const gcMME_SERVICE_WEBMAIL_SEND_VCARD As Long = 13104
    Public Const gcMME_SERVICE_WEBMAIL_ADD_NEW_RECIPIENTS As Long = 13105
    Public Const gcMME_SERVICE_WEBMAIL_AUTO_SPECKCHECK As Long = 13106
    Public Const gcMME_SERVICE_GLOBALFOOTERS As Long = 13107
    Public Const gcMME_SERVICE_XCLIENT As Long = 13108

    ''' <summary>
    ''' Calendar reuses the id of webmail tasks (10102), and publishing reuses the id of HTTP
    ''' (10800).
    ''' </summary>
    Public Const gcMME_SERVICE_CALENDAR As Long = 10102
    Public Const gcMME_SERVICE_CALENDAR_PUBLISHING As Long = 10800

    ''' <summary>
    ''' These are feature ids for IsFeatureLicensed, numbered apart from the service ids above.
    ''' </summary>
    Public Const FEATURE_TASKS As Int32 = 1
    Public Const FEATURE_COLLABORATION As Int32 = 2
    Public Const FEATURE_OUTLOOKSYNC As Int32 = 101
    Public Const FEATURE_FILES As Int32 = 201

    ''' <summary>
    ''' GetEdition produces only Standard, Professional, Enterprise and Premium; the code here never
    ''' returns the other members.
    ''' </summary>
    Public Enum ProductEdition
        Standard
        Professional
        Enterprise
        Premium
        Free
        Hosted
        EnterpriseWithMailStore
        EnterpriseWithMicrosoftStore
        EnterprisePlusWithMailStore
    End Enum

    ''' <summary>
    ''' Feature ids for IsFeatureLicensed; the enterprise features go by the collaboration
    ''' entitlement.
    ''' </summary>
    Public Enum Feature
        Enterprise = FEATURE_COLLABORATION
    End Enum

    ''' <summary>
    ''' Native licence check by service id; every caller here treats only a return of 1 as granted.
    ''' The native module and its licence data are not part of this program: with no licence data,
    ''' no service is granted.
    ''' </summary>
    Private Shared Function LicenseGranted(ByVal dwService As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The version is the product code's last two digits, so 305 gives 5. A result of zero or below
    ''' becomes 1, as from 300, or from a negative code since Mod keeps the sign. Callers therefore
    ''' always get at least 1.
    ''' </summary>
    Public Shared Function GetProductVersion(Optional ByVal sHost As String = "") As Integer
        Dim isInstalled As Int64
        Dim sValue As Int32

        isInstalled = modConfig.GetInstalledProductCode(sHost)
        sValue = CInt(isInstalled Mod 100)
        If sValue <= 0 Then
            sValue = 1
        End If
        GetProductVersion = sValue
    End Function

    ''' <summary>
    ''' True for the Enterprise and Premium editions, that is, when the rounded hundreds of the
    ''' product code are 3 or 7.
    ''' </summary>
    Public Shared Function IsEnterpriseInstalled(Optional ByVal sHost As String = "") As Boolean
        Dim oEdition As ProductEdition

        oEdition = Licensing.GetEdition(sHost)
        IsEnterpriseInstalled = (oEdition = ProductEdition.Enterprise) Or (oEdition = ProductEdition.Premium)
    End Function

    Public Shared Function IsStandardInstalled(Optional ByVal sHost As String = "") As Boolean
        IsStandardInstalled = (GetEdition(sHost) = ProductEdition.Standard)
    End Function

    ''' <summary>
    ''' Unlike its siblings, the host here is required and passed ByRef. GetEdition takes it ByVal,
    ''' so the caller's variable is left as it was.
    ''' </summary>
    Public Shared Function IsProfessionalInstalled(ByRef sHost As String) As Boolean
        IsProfessionalInstalled = (GetEdition(sHost) = ProductEdition.Professional)
    End Function

    Public Shared Function GetEdition(Optional ByVal sHost As String = "") As ProductEdition
        Dim isInstalled As Int64
        Dim oReturn As ProductEdition

        ' The / operator divides as floating point and CLng rounds half to even, so this takes the
        ' nearest hundred, not the truncated one. For example, 305 and 260 both give 3
        ' (Enterprise), 250 gives 2, and 350 gives 4, which falls to Standard.
        isInstalled = CLng(modConfig.GetInstalledProductCode(sHost) / 100)
        ' Only 2, 3 and 7 are recognised; any other value, including 0 and 1, reads as Standard.
        Select Case isInstalled
            Case 3
                oReturn = ProductEdition.Enterprise
            Case 2
                oReturn = ProductEdition.Professional
            Case 7
                oReturn = ProductEdition.Premium
            Case Else
                oReturn = ProductEdition.Standard
        End Select
        GetEdition = oReturn
    End Function

    ''' <summary>
    ''' This is the public entry to the grant check. It returns LicenseGranted's code unchanged, so
    ''' callers must compare it with 1 themselves.
    ''' </summary>
    Public Shared Function GrantedLicense(ByVal iService As Integer) As Integer
        Return Licensing.LicenseGranted(iService)
    End Function

    ''' <summary>
    ''' This instance method reads Product Code from the local machine's registry directly,
    ''' bypassing modConfig and any host. It uses the same rounded-hundreds rule as GetEdition but
    ''' returns the raw number. Values below 1 are raised to 1, so 50 (0.5 rounds to 0) gives 1.
    ''' </summary>
    Public Function GetProductEdition() As Integer
        Dim lProductEdition As Int32
        Dim lServerProductCode As Int64

        lProductEdition = 0
        lServerProductCode = modRegistry.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Code", 0, modRegistry.HKEY_LOCAL_MACHINE)
        lProductEdition = CInt(lServerProductCode / 100)
        If lProductEdition < 1 Then
            lProductEdition = 1
        End If

        Return lProductEdition
    End Function

    Public Shared Function IsFeatureLicensed(ByVal FeatureID As Int32) As Boolean
        Dim iPermit As Integer

        ' Collaboration (2), which Feature.Enterprise equals, and Outlook sync (101) need the
        ' collaboration service 11400. Every other id, such as tasks (1) or files (201), goes by
        ' the webmail service 10100.
        If (FeatureID = FEATURE_COLLABORATION) Or (FeatureID = FEATURE_OUTLOOKSYNC) Then
            iPermit = GrantedLicense(11400) ' COllaboration entitlement
        Else
            iPermit = GrantedLicense(10100) ' WebMail entitlement
        End If

        If iPermit = 1 Then
            IsFeatureLicensed = True
        Else
            IsFeatureLicensed = False
        End If
    End Function

    ''' <summary>
    ''' Sharing needs both the collaboration grant and a Collaboration Status of exactly 1. The
    ''' registry is read only after the grant is confirmed.
    ''' </summary>
    Public Shared Function AllowSharing() As Boolean
        Dim lState As Int64

        AllowSharing = False
        If GrantedLicense(11400) = 1 Then
            lState = modRegistry.GetRegistryLong("SOFTWARE\cylatia\cylatia", "Collaboration Status", 0, modRegistry.HKEY_LOCAL_MACHINE)
            AllowSharing = (lState = 1)
        End If
    End Function

    ''' <summary>
    ''' Unlike AllowSharing, there is no licence check here. Only the Archiving Status value under
    ''' the WebMail options key decides, and only a value of exactly 1 allows archiving.
    ''' </summary>
    Public Shared Function AllowArchiving() As Boolean
        Dim lState As Int64

        lState = modRegistry.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\WebMail\Options", "Archiving Status", 0, modRegistry.HKEY_LOCAL_MACHINE)
        AllowArchiving = (lState = 1)
    End Function
End Class
End Namespace
