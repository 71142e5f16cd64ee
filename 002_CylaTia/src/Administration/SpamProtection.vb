' Reads spam-scoring criteria from two tab-separated files in the mail configuration directory.
' SPAMVAL.TAB gives each criterion's ID and two integer weights, and SPAMVAL.DEF maps IDs to
' descriptions. GetCriteria walks the weights file and, for each valid line, asks
' GetCriterionDescription for the text. That lookup fills a shared dictionary from the description
' file on first use and reuses it afterwards. Results come back as SpamProtectionCriterion objects
' whose setters are private, so their values are fixed once constructed.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.DirectoryServices

Namespace Administration
    ''' <summary>
    ''' Class for reading/writing spam protection configuration.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class SpamProtection
        ''' <summary>
        ''' Shared ID-to-description cache. Nothing means not loaded yet. Once built it is never
        ''' rebuilt, so later edits to SPAMVAL.DEF are not seen for the life of the process.
        ''' </summary>
        Private Shared CriteriaDescriptions As Dictionary(Of String, String) = Nothing

        Private Shared Sub LoadCriteriaDescriptions()
            ' The dictionary is created before the file check. A missing SPAMVAL.DEF therefore
            ' leaves an empty, non-Nothing cache, and later calls never retry the load.
            CriteriaDescriptions = New Dictionary(Of String, String)
            Dim fi As New FileInfo(GetMailConfigDirectory("") & "\SPAMVAL.DEF")
            If fi.Exists Then
                Dim sr As New StreamReader(fi.OpenRead())
                While Not sr.EndOfStream
                    Dim Line As String = sr.ReadLine()
                    Dim Values() As String = Line.Split(vbTab)
                    ' Only the first two tab-separated fields are used. Extra fields are ignored
                    ' and lines without a tab are skipped. An ID that appears twice makes
                    ' Dictionary.Add throw ArgumentException, which propagates to the caller.
                    If Values.Length >= 2 Then
                        CriteriaDescriptions.Add(Values(0), Values(1))
                    End If
                End While
                sr.Close()
            End If
        End Sub

        Private Shared Function GetCriterionDescription(ByVal CriterionID As String) As String
            If CriteriaDescriptions Is Nothing Then
                LoadCriteriaDescriptions()
            End If
            ' The indexer throws KeyNotFoundException for an ID with no SPAMVAL.DEF entry, and
            ' GetCriteria does not catch it, so one such ID aborts the whole listing.
            Return CriteriaDescriptions(CriterionID)
        End Function

        ''' <summary>
        ''' Returns a list of valid criteria.
        ''' </summary>
        ''' <returns>List of criteria, including weights.</returns>
        ''' <remarks>Reads from the system configuration to ensure accurate weightings.</remarks>
        Public Shared Function GetCriteria() As List(Of SpamProtectionCriterion)
            Dim fi As New FileInfo(GetMailConfigDirectory("") & "\SPAMVAL.TAB")
            Dim Values As New List(Of SpamProtectionCriterion)
            If fi.Exists Then
                Dim sr As New StreamReader(fi.OpenRead())
                While Not sr.EndOfStream
                    Dim Line As String = sr.ReadLine()
                    Dim Data() As String = Line.Split(vbTab)
                    Dim PositiveWeight As Integer
                    Dim NegativeWeight As Integer

                    ' A line is kept only if it has exactly three fields and both weights parse as
                    ' integers. The non-short-circuit And runs both TryParse calls regardless. For
                    ' example, "X1<tab>5<tab>-3" yields weights 5 and -3, while "X1<tab>5" and
                    ' "X1<tab>five<tab>-3" are both skipped silently.
                    If Data.Length = 3 AndAlso (Integer.TryParse(Data(1), PositiveWeight) And Integer.TryParse(Data(2), NegativeWeight)) Then
                        Dim Weighting As New SpamProtectionCriterion(Data(0), GetCriterionDescription(Data(0)), PositiveWeight, NegativeWeight)
                        Values.Add(Weighting)
                    End If
                End While
                sr.Close()
            End If
            ' A missing SPAMVAL.TAB yields an empty list rather than an error.
            Return Values
        End Function

        ''' <summary>
        ''' A class representing a criterion that can be processed for spam.
        ''' </summary>
        Public Class SpamProtectionCriterion
            Private _ID As String = String.Empty
            Private _Description As String = String.Empty
            Private _PositiveWeighting As Integer = 0
            Private _NegativeWeighting As Integer = 0

            ''' <summary>
            ''' Assigns through the private setters, the only place the values are set.
            ''' </summary>
            Public Sub New(ByVal ID As String, ByVal Description As String, ByVal PositiveWeighting As Integer, ByVal NegativeWeighting As Integer)
                Me.ID = ID
                Me.Description = Description
                Me.PositiveWeighting = PositiveWeighting
                Me.NegativeWeighting = NegativeWeighting
            End Sub

            ''' <summary>
            ''' MemberwiseClone copies the four fields shallowly. They are strings and integers with
            ''' private setters only, so neither the original nor the copy can alter the other.
            ''' </summary>
            Public Function Clone() As SpamProtectionCriterion
                Return DirectCast(Me.MemberwiseClone, SpamProtectionCriterion)
            End Function

            ''' <summary>
            ''' Gets the criterion ID.
            ''' </summary>
            Public Property ID() As String
                Get
                    Return _ID
                End Get
                Private Set(ByVal value As String)
                    _ID = value
                End Set
            End Property

            ''' <summary>
            ''' Gets the criterion description.
            ''' </summary>
            Public Property Description() As String
                Get
                    Return _Description
                End Get
                Private Set(ByVal value As String)
                    _Description = value
                End Set
            End Property

            ''' <summary>
            ''' Gets the positive weighting that should be applied.
            ''' </summary>
            Public Property PositiveWeighting() As Integer
                Get
                    Return _PositiveWeighting
                End Get
                Private Set(ByVal value As Integer)
                    _PositiveWeighting = value
                End Set
            End Property

            ''' <summary>
            ''' Gets the negative weighting that should be applied.
            ''' </summary>
            Public Property NegativeWeighting() As Integer
                Get
                    Return _NegativeWeighting
                End Get
                Private Set(ByVal value As Integer)
                    _NegativeWeighting = value
                End Set
            End Property
        End Class
    End Class
End Namespace
