' Holds one mailbox's signatures, keyed by ID, and exposes a list copy of them for XML
' serialization. On the first access to Signatures, the dictionary is built from the list that
' deserialization filled; after that, each read of SerialisationSignatures rebuilds the list from
' the dictionary. Setting Postoffice or Mailbox copies the value into every signature currently
' held. Lookups either scan by display name or index by ID, and "[DEFAULT]" produces a fresh
' DefaultSignature that is not stored. AddSignature and DeleteSignature report Long status codes,
' with 0 standing for a failure that was swallowed.
Imports System.Collections.Generic

Public Class SignatureCollection

    Private _Mailbox As String
    Private _Postoffice As String
    Dim _Signatures As Dictionary(Of String, Signature)

    Dim _SerialisationSignatures As New List(Of Signature)

    ''' <summary>
    ''' XmlSerializer writes this list out and, on reading, adds items into the list instance
    ''' returned here. Once the dictionary exists, every get returns a new copy, so changes made to
    ''' a returned list are not kept.
    ''' </summary>
    <Xml.Serialization.XmlElement(ElementName:="Signature")> Public ReadOnly Property SerialisationSignatures() As List(Of Signature)
        Get
            If Not (_Signatures Is Nothing) Then
                _SerialisationSignatures = New List(Of Signature)(_Signatures.Values)
            End If

            Return _SerialisationSignatures
        End Get
    End Property

    ''' <summary>
    ''' The dictionary is keyed by each signature's ID, and reading ID can generate a GUID for a
    ''' signature that had none. A duplicate ID makes Add throw partway through the loop, leaving
    ''' the dictionary partly filled.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public ReadOnly Property Signatures() As Dictionary(Of String, Signature)
        Get
            Dim oSig As Signature

            If (_Signatures Is Nothing) Then
                _Signatures = New Dictionary(Of String, Signature)

                'Populate signature list using serialisation collection
                For Each oSig In _SerialisationSignatures
                    _Signatures.Add(oSig.ID, oSig)
                Next
            End If

            Return _Signatures
        End Get
    End Property

    ''' <summary>
    ''' The setter walks Signatures, so it also triggers the lazy build of the dictionary if that
    ''' has not happened yet.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public Property Postoffice() As String
        Get
            Return Me._Postoffice
        End Get
        Set(ByVal Value As String)
            Me._Postoffice = Value

            For Each oSig As Signature In Me.Signatures.Values
                oSig.Postoffice = value
            Next
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnore()> Public Property Mailbox() As String
        Get
            Return Me._Mailbox
        End Get
        Set(ByVal Value As String)
            Me._Mailbox = Value

            For Each oSig As Signature In Me.Signatures.Values
                oSig.Mailbox = value
            Next
        End Set
    End Property


    ''' <summary>
    ''' Scans linearly and stops at the first exact, case-sensitive match. Any exception is
    ''' swallowed and reported as False.
    ''' </summary>
    Public Function SignatureExists(ByVal DisplayName As String) As Boolean
        Dim bRet As Boolean = False

        Try
            For Each oSig As Signature In Me.Signatures.Values
                If oSig.DisplayName = DisplayName Then
                    bRet = True
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Returns the ID of the first signature whose display name matches exactly, or "" when none
    ''' matches or the scan throws.
    ''' </summary>
    Public Function GetSignatureID(ByVal DisplayName As String) As String
        Dim Ret As String = ""

        Try
            For Each oSig As Signature In Me.Signatures.Values
                If oSig.DisplayName = DisplayName Then
                    Ret = oSig.ID
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' An empty name returns Nothing immediately, and otherwise the first exact match is returned.
    ''' The "[DEFAULT]" branch sits inside the Catch block, so it applies only when the scan throws.
    ''' </summary>
    Public Function GetSignatureByName(ByVal DisplayName As String) As Signature
        Dim oRet As Signature = Nothing

        If DisplayName = "" Then Return Nothing

        Try
            For Each oSig As Signature In Me.Signatures.Values
                If oSig.DisplayName = DisplayName Then
                    oRet = oSig
                    Exit For
                End If
            Next
        Catch ex As Exception
            If DisplayName.ToUpper = "[DEFAULT]" Then
                oRet = New DefaultSignature
                oRet.Postoffice = Me._Postoffice
                oRet.Mailbox = Me._Mailbox
                oRet.DisplayName = "[DEFAULT]"
            End If
        End Try

        Return oRet
    End Function

    ''' <summary>
    ''' "[DEFAULT]" is matched case-insensitively and returns a new DefaultSignature that carries
    ''' this collection's postoffice and mailbox. Any other ID is looked up in the dictionary, and a
    ''' missing key raises KeyNotFoundException, which becomes Nothing.
    ''' </summary>
    Public Function GetSignatureByID(ByVal ID As String) As Signature
        Dim oRet As Signature = Nothing

        If ID.ToUpper = "[DEFAULT]" Then
            oRet = New DefaultSignature
            oRet.Postoffice = Me._Postoffice
            oRet.Mailbox = Me._Mailbox
            oRet.DisplayName = "[DEFAULT]"
        Else
            Try
                oRet = Me.Signatures.Item(ID)
            Catch ex As Exception
                oRet = Nothing
            End Try
        End If

        Return oRet
    End Function

    ''' <summary>
    ''' Returns 2 when a signature with this display name already exists, the SetText status on
    ''' success, or 0 if any step throws. oSignature and SignatureID come back to the caller ByRef.
    ''' </summary>
    Public Function AddSignature(ByVal DisplayName As String, ByVal Contents As String, ByRef oSignature As Signature, Optional ByRef SignatureID As String = "", Optional ByVal IsHTML As Boolean = False) As Long
        Dim lRet As Long = 0

        If Not SignatureExists(DisplayName) Then
            'Create a signature item

            Try
                'Create new in progress signature
                oSignature = New ManagedSignature

                oSignature.Postoffice = Me._Postoffice
                oSignature.Mailbox = Me._Mailbox

                'Only set the ID of the new signature if we have been supplied with one. 
                oSignature.ID = IIf(SignatureID.Length > 0, SignatureID, "")
                oSignature.DisplayName = DisplayName

                'Add the new signature
                Me.Signatures.Add(oSignature.ID, oSignature)
                ' The key and the value written back come from the same ID getter, so a caller
                ' that passed no ID receives the generated one.
                SignatureID = oSignature.ID

                'Set contents for this new signature
                lRet = oSignature.SetText(Contents, IsHTML)

            Catch ex As Exception

            End Try
        Else
            lRet = 2
        End If

        Return lRet
    End Function

    ''' <summary>
    ''' Removes the entry by ID, which does not throw when the key is absent, and then optionally
    ''' deletes "&lt;ID&gt;.txt" and "&lt;ID&gt;.html" under the mailbox's identities config path.
    ''' Returns 1 when every step completes and 0 if anything threw.
    ''' </summary>
    Public Function DeleteSignature(ByVal SignatureID As String, Optional ByVal PurgeContentFiles As Boolean = True) As Long
        Dim lRet As Long = 0
        Dim sHTMLFile As String
        Dim sTextFile As String = ""
        sHTMLFile = ""

        Try
            'Remove the signature from the collection
            Me.Signatures.Remove(SignatureID)

            ' The file paths are built from SignatureID, not from the signature's TextFileName or
            ' HTMLFileName properties.
            sTextFile = IdentitiesManager.GetMailboxIdentitiesConfigPath(Postoffice, Me.Mailbox) & SignatureID & ".txt"
            sHTMLFile = IdentitiesManager.GetMailboxIdentitiesConfigPath(Postoffice, Me.Mailbox) & SignatureID & ".html"

            'Remove the content files of the signature
            If PurgeContentFiles Then
                System.IO.File.Delete(sTextFile)
                System.IO.File.Delete(sHTMLFile)
            End If

            lRet = 1
        Catch ex As Exception

        End Try

        Return lRet
    End Function

End Class
