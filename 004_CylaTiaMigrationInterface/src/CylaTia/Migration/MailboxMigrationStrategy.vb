Imports System.Xml.Serialization

Namespace Global.CylaTia.Migration

    ''' <summary>
    ''' The strategy chosen for the whole server or for one postoffice, as kept in
    ''' MigrationConfiguration.
    ''' </summary>
    Public Class MailboxMigrationStrategy

        ''' <summary>
        ''' Empty for the server-wide strategy.
        ''' </summary>
        <XmlAttribute()> Public Property Postoffice As String = String.Empty
        Public Property Enabled As Boolean
        Public Property SourceDescription As String
        Public Property MigrationStrategy As MigrationStrategy

        ''' <summary>
        ''' Saves the whole migration configuration this strategy belongs to.
        ''' </summary>
        Public Sub Serialise()
            MigrationConfiguration.Instance.Save()
        End Sub

    End Class

End Namespace
