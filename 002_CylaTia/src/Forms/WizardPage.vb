Imports System.Drawing
Imports System.Windows.Forms

Namespace Forms

    ''' <summary>
    ''' Where a page stands in a wizard. Exterior pages (First, Last) show the wizard's Image beside
    ''' the page; interior pages show the title and description in a header above it. The other
    ''' names are the ones the wizards use for the same three places.
    ''' </summary>
    Public Enum WizardPagePosition
        First = 0
        Middle = 1
        Last = 2
        Start = First
        SourceSelection = First
        Center = Middle
        _Center = Middle
        _Large_Center = Middle
        Inner = Middle
        Interior = Middle
        DomainLevelConfiguration = Middle
        Discovery = Middle
        [Single] = Middle
        Completed = Last
    End Enum

    ''' <summary>
    ''' Where Wizard.Navigate goes: the previous or next relevant page, or the last page.
    ''' </summary>
    Public Enum WizardNavigation
        Back
        [Next]
        Finished
    End Enum

    ''' <summary>
    ''' One page of a Wizard. The wizard sets Wizard before the page is shown, calls
    ''' IsCurrentlyRelevant to skip it, OnPageShown when it appears, and ValidatePage and
    ''' OnPageAdvance when the user moves on.
    ''' </summary>
    Public Class WizardPage
        Inherits UserControl

        Public Event ReadyToAdvance As EventHandler

        Private ReadOnly Feedback As New ErrorProvider()
        Private _Wizard As Wizard

        Public Overridable ReadOnly Property Title() As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property Description() As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property Position() As WizardPagePosition
            Get
                Return WizardPagePosition.Middle
            End Get
        End Property

        ''' <summary>
        ''' A page that advances automatically has no Next button of its own: it calls
        ''' RaiseReadyToAdvance when its work is done.
        ''' </summary>
        Public Overridable ReadOnly Property AdvancesAutomatically() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property AllowReverseNavigation() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Property Wizard() As Wizard
            Get
                Return _Wizard
            End Get
            Friend Set(ByVal value As Wizard)
                _Wizard = value
            End Set
        End Property

        Public Overridable Function IsCurrentlyRelevant() As Boolean
            Return True
        End Function

        Public Overridable Sub OnPageShown()
        End Sub

        Public Overridable Sub OnPageAdvance()
        End Sub

        Protected Overridable Function ValidatePage() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Clears the feedback of an earlier attempt, then asks the page to validate itself.
        ''' </summary>
        Friend Function RunValidation() As Boolean
            Feedback.Clear()
            Return ValidatePage()
        End Function

        Protected Sub ProvideErrorFeedback(ByVal Control As Control, ByVal Message As String)
            Feedback.SetError(Control, Message)
        End Sub

        Protected Sub RaiseReadyToAdvance()
            RaiseEvent ReadyToAdvance(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
