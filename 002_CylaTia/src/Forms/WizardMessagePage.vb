Imports System.Windows.Forms

Namespace Forms

    ''' <summary>
    ''' A page that only shows a message, such as the final page of a wizard that cannot go on.
    ''' </summary>
    Public Class WizardMessagePage
        Inherits WizardPage

        Private ReadOnly _Title As String
        Private ReadOnly _Description As String
        Private ReadOnly _Position As WizardPagePosition
        Private ReadOnly _AllowReverseNavigation As Boolean

        Public Sub New(ByVal Title As String, ByVal Description As String, ByVal Message As String, ByVal Position As WizardPagePosition, ByVal AllowReverseNavigation As Boolean)
            _Title = Title
            _Description = Description
            _Position = Position
            _AllowReverseNavigation = AllowReverseNavigation
            Dim MessageLabel As New Label()
            MessageLabel.Dock = DockStyle.Fill
            MessageLabel.Text = Message
            Controls.Add(MessageLabel)
        End Sub

        Public Overrides ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Public Overrides ReadOnly Property Position() As WizardPagePosition
            Get
                Return _Position
            End Get
        End Property

        Public Overrides ReadOnly Property AllowReverseNavigation() As Boolean
            Get
                Return _AllowReverseNavigation
            End Get
        End Property

    End Class

End Namespace
