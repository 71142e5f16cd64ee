Imports CylaTia.Administration.Settings
Imports CylaTia.Configuration.Providers
Imports CylaTia.Configuration.Providers.Settings
Imports CylaTia.Configuration

Namespace Administration.Providers
	''' <summary>
	''' Values of the Providers "Platform" registry value. 0 selects the native MEAI*.DLL calls;
	''' any other value, and a missing value (Unknown), the managed configuration providers.
	''' </summary>
	Public Enum PlatformCodes
		Native = 0
		Unknown = -1
	End Enum

	''' <summary>
	''' The native platform under the name POPRetriever tests.
	''' </summary>
	Public Enum Providers
		v2 = PlatformCodes.Native
	End Enum

	''' <summary>
	'''	Provides management capabilities for retrieving values from the scripting interpreters	
	'''	</summary>
	<CLSCompliant(True)> _
	Public MustInherit Class ProviderAdapterBase
		Inherits MarshalByRefObject
		Implements IDisposable

		''' <summary>
		''' Opened by subclasses in ProviderInit, then closed and released on Dispose.
		''' </summary>
		Protected Friend ProviderObject As ProviderBase

		''' <summary>
		''' Shared by all adapters. Reads Platform under the Providers key and falls back to
		''' Unknown.
		''' </summary>
		<CLSCompliant(True)> _
		Public Shared ProviderPlatform As New MonitoredRegistryValue("SOFTWARE\CylaTia\CylaTia\Providers", "Platform", PlatformCodes.Unknown)

		''' <summary>
		''' The native platform under the names the wrappers test.
		''' </summary>
		Public Enum Platform
			LegacyPlatform = PlatformCodes.Native
		End Enum

		Public Enum PlatformOptions
			XP = PlatformCodes.Native
		End Enum

		Public Enum PLATFORMS
			PLATFORM_LINUX = PlatformCodes.Native
		End Enum

		''' <summary>
		''' Results of the wrappers' operations, as the native calls return them.
		''' </summary>
		Public Const RETVAL_SUCCESS As Integer = 1
		Public Const RETVAL_ERROR As Integer = 0
		Public Const Result_Success As Integer = 1
		Public Const Result_Failure As Integer = 0

        Public MustOverride Sub ProviderInit()

        Private Sub ProviderUnInit()

            ' The reference is cleared after Close, so a second call does nothing.
            If ProviderObject IsNot Nothing Then
                ProviderObject.Close()
                ProviderObject = Nothing
            End If

        End Sub
        Public Function FindClose() As Boolean
            ' Unlike ProviderUnInit this keeps the reference, so a later Dispose calls Close
            ' again.
            If ProviderObject IsNot Nothing Then ProviderObject.Close()
        End Function

        Private disposedValue As Boolean ' To detect redundant calls
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then
					ProviderUnInit()
				End If
			End If
			' Set even when disposing is False, so a later Dispose(True) will not close the
			' provider.
			Me.disposedValue = True
		End Sub

#Region " IDisposable Support "
		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
			Dispose(True)
		End Sub
#End Region

	End Class
End Namespace
