Imports System.IO
Imports System.Xml.Serialization

Namespace Global.CylaTia.Migration

    ''' <summary>
    ''' The migration strategies, server-wide and per postoffice, kept in Migration.xml in the
    ''' configuration directory. Instance is read from that file once and then shared.
    ''' </summary>
    Public Class MigrationConfiguration

        Private Shared _Instance As MigrationConfiguration

        Public Property ServerMigrationStrategy As New MailboxMigrationStrategy
        Public Property PostofficeMigrationStrategies As New List(Of MailboxMigrationStrategy)

        Public Shared ReadOnly Property Instance As MigrationConfiguration
            Get
                If _Instance Is Nothing Then
                    If File.Exists(FilePath) Then
                        Using Reader = File.OpenRead(FilePath)
                            _Instance = CType(CreateSerializer().Deserialize(Reader), MigrationConfiguration)
                        End Using
                    Else
                        _Instance = New MigrationConfiguration
                    End If
                End If
                Return _Instance
            End Get
        End Property

        ''' <summary>
        ''' Names compare without case. Returns Nothing for an unknown postoffice unless Create is set.
        ''' </summary>
        Public Function GetPostofficeMigrationStrategy(ByVal PostofficeName As String, ByVal Create As Boolean) As MailboxMigrationStrategy
            Dim Strategy = PostofficeMigrationStrategies.FirstOrDefault(Function(S) String.Equals(S.Postoffice, PostofficeName, StringComparison.OrdinalIgnoreCase))
            If Strategy Is Nothing AndAlso Create Then
                Strategy = New MailboxMigrationStrategy With {.Postoffice = PostofficeName}
                PostofficeMigrationStrategies.Add(Strategy)
            End If
            Return Strategy
        End Function

        Public Sub Save()
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            Using Writer = File.Create(FilePath)
                CreateSerializer().Serialize(Writer, Me)
            End Using
        End Sub

        Private Shared ReadOnly Property FilePath As String
            Get
                Return Path.GetFullPath(Path.Combine(Administration.Postoffice.GetConfigurationDirectory(), "Migration.xml"))
            End Get
        End Property

        ''' <summary>
        ''' The strategy classes are named to the serializer, as it cannot find subclasses itself.
        ''' </summary>
        Private Shared Function CreateSerializer() As XmlSerializer
            Return New XmlSerializer(GetType(MigrationConfiguration), MigrationStrategy.GetImplementations().ToArray())
        End Function

    End Class

End Namespace
