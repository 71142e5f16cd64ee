' Numbers the kinds of web site used by administration code.
Namespace Administration.Web.WebApplication

  Public Enum WebSiteType
    WebAdmin = 0
    WebMail = 1
    MobileWebMail = 2
    Protocols = 3
  End Enum

End Namespace
