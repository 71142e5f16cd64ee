' Web application kinds, numbered from 1, unlike CylaTiaApplication's zero-based values.
Namespace Administration.Web
Public Enum MEWebAppType
    WEBMAIL = 1
    WEBADMIN = 2
    MOBILE_WEBMAIL = 3
End Enum
End Namespace
