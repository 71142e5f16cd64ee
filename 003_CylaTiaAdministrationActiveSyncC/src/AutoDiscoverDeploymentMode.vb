Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Platform

''' <summary>
''' Keep this order. The wildcard page compares modes with &gt;=, so reordering members changes when
''' that page is shown.
''' </summary>
Public Enum AutoDiscoverDeploymentMode
    SslBindingOnAllInterfacesSite   'The site selected on the CylaTia AutoDiscover page because it has an SSL binding on all interfaces
    WildcardCertificateSite         'A site nominated by the user because it has a binding with a wildcard certificate that can be used for our domain
    EligibleSslSite                 'An SSL site that is eligible (not the default web site)
    CylaTiaProtocolsSite         'The Default Web Site, or if necessary an eligible SSL site if the Default Web Site doesn't exist or already has a CylaTia-Protocols virtual directory. 
    NotSelected                     'No option has been selected.
End Enum
