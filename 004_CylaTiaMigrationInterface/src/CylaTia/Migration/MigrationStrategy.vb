Imports System.ComponentModel
Imports System.IO
Imports PriraTo

Namespace Global.CylaTia.Migration

    ''' <summary>
    ''' How mailbox content is fetched from the origin server. The wizard edits an instance in a
    ''' PropertyGrid and stores it in MigrationConfiguration, so subclasses need a public
    ''' parameterless constructor and public read/write properties.
    ''' </summary>
    Public MustInherit Class MigrationStrategy

        ''' <summary>
        ''' The concrete strategies in the assemblies beside this one.
        ''' </summary>
        Public Shared Function GetImplementations() As List(Of Type)
            Dim T = GetType(MigrationStrategy)
            Dim Directory As New DirectoryInfo(Path.GetDirectoryName(T.Assembly.Location))
            Return T.FindImplementingTypes(Directory, True).Where(Function(Strategy) Not Strategy.IsAbstract).ToList()
        End Function

        Public MustOverride Function ValidateConfiguration(ByRef ValidationError As String) As Boolean

        <Browsable(False)>
        Public Overridable ReadOnly Property CanTestConfiguration As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable Function TestConfiguration(ByRef FailureMessage As String) As Boolean
            FailureMessage = "This strategy cannot be tested."
            Return False
        End Function

    End Class

End Namespace
