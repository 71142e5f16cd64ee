Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' The AutoDiscover reporting settings of the server, read from the registry values that
    ''' AutodiscoverCustomConfiguration also reads.
    ''' </summary>
    Public NotInheritable Class ActiveSyncSiteManager

        Private Sub New()
        End Sub

        ''' <summary>1 prefixes AutoDiscoveryDomainValue to the domain, 2 uses it as the host, else the domain.</summary>
        Public Shared ReadOnly Property AutoDiscoveryDomainMode() As Integer
            Get
                Return modRegistry.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Reporting Mode", 0)
            End Get
        End Property

        Public Shared ReadOnly Property AutoDiscoveryDomainValue() As String
            Get
                Return modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Value", 0)
            End Get
        End Property

        Public Shared ReadOnly Property AutoDiscoveryReportsSSL() As Boolean
            Get
                Return AutodiscoverCustomisation.AutodiscoverCustomConfiguration.GetAutoDiscoverReportSSL()
            End Get
        End Property

    End Class

End Namespace
