' Serves as the base type that the wizard list discovers and instantiates per migration.
' Subclasses supply the MigrationSource and their wizard pages, and may override ReportMessage.
' DisplayName and Description read the same attributes the list uses for item text.
' ExtensionsDirectory tells the list where to search for implementations.
Imports CylaTia.Migration
Imports System.ComponentModel
Imports System.IO

Public MustInherit Class MigrationWizardSource

    Public MustOverride ReadOnly Property Source As MigrationSource
    Public MustOverride ReadOnly Property Pages As List(Of Forms.WizardPage)

    ''' <summary>
    ''' When this is non-empty, the report page shows it instead of the list of migrated
    ''' postoffices.
    ''' </summary>
    Public Overridable ReadOnly Property ReportMessage As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the runtime type's short name when there is no DisplayNameAttribute.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            Dim T = Me.GetType
            Dim Name = T.Name
            Dim NameAttr = T.GetCustomAttributes(GetType(DisplayNameAttribute), False).FirstOrDefault
            If NameAttr IsNot Nothing Then
                Name = CType(NameAttr, DisplayNameAttribute).DisplayName
            End If
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when the type has no DescriptionAttribute.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Dim T = Me.GetType
            Dim Name = String.Empty
            Dim NameAttr = T.GetCustomAttributes(GetType(DescriptionAttribute), False).FirstOrDefault
            If NameAttr IsNot Nothing Then
                Name = CType(NameAttr, DescriptionAttribute).Description
            End If
            Return Name
        End Get
    End Property

    Public Shared ReadOnly Property ExtensionsDirectory As IO.DirectoryInfo
        Get
            ' Resolved on each access as the folder of the assembly that defines this class.
            Dim ExtensionLocation = Path.GetDirectoryName(GetType(MigrationWizardSource).Assembly.Location)
            Dim d As New IO.DirectoryInfo(ExtensionLocation)
            Return d
        End Get
    End Property

End Class
