' Sets the contract each provisionable component implements: its identity and status flags,
' loading and saving its configuration, and provision, removal, verification, execution and state
' reads run against a ProvisionParameterManager, optionally narrowed by a scope string. Operations
' return Int64 codes; GetState takes the options ByRef and can skip loading state.
Namespace Provision

  Public Interface IProvision

    Function Get_Code() As String
    Function Get_DisplayName() As String
    Function Get_ShortName() As String
    Sub SetStatus(ByVal Status As Boolean)
    Function IsVisible() As Boolean
    Function Execute(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Int64


    Function Provision(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Int64
    Function Remove(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Int64
    Function Verify(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Int64
    Function GetState(ByRef Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing, Optional ByVal LoadState As Boolean = True) As Int64
    Function IsInstalled() As Boolean
    Function IsProvisionable() As Boolean
    Function IsMandatory() As Boolean
    Function IsEnabled() As Boolean
    Sub SetWriter(ByRef Writer As ProvisionWriter)
    Function LoadConfiguration() As Int64
    Sub SaveConfiguration()

  End Interface

End Namespace
