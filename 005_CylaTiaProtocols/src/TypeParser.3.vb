' Turns EWS XML elements into the generated EWS object types through overloaded shared Parse
' functions, each filling a ByRef target. Most overloads create the target when it is Nothing,
' then match child local names or attribute names case-insensitively and skip anything
' unrecognised. Composite overloads hand off to simpler ones: a target folder goes to a
' distinguished or plain folder id, an attachment list to file attachments, a time zone to its
' standard and daylight times, and a transition to its target. Only the integer, sync-scope and
' notification-event overloads can return False; the others return True or let exceptions
' propagate. The namespace manager must map the prefix t for the distinguished-folder mailbox
' lookup.
Imports System.Collections.Generic
Imports System.Xml
Imports PriraTo.DAVLIB
Imports CylaTia.Protocols.EWS
Imports System.Text

Partial Public Class TypeParser


    ''' <summary>
    ''' Builds one EmailAddressType per child of xItem, filled by the EmailAddressType overload, so
    ''' an element with no children yields an empty array. Every child is cast to XmlElement, so the
    ''' element must contain only element children. The per-recipient result is ignored and True is
    ''' always returned.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef recipients() As EmailAddressType, ByRef nm As XmlNamespaceManager) As Boolean


        Dim success As Boolean = True

        Dim list As New List(Of EmailAddressType)()

        For Each xRecipient As XmlElement In xItem
            Dim oRecipient As New EmailAddressType()

            TypeParser.Parse(xRecipient, oRecipient, nm)
            list.Add(oRecipient)


        Next

        ' The caller's array is replaced with a new one rather than extended.
        recipients = list.ToArray()
        Return True

    End Function


    ''' <summary>
    ''' Both the msgfolderroot case and the Else branch return msgfolderroot, so every name, known
    ''' or not, maps to that value. A Nothing sName throws on ToLowerInvariant.
    ''' </summary>
    Public Shared Function GetDistinguishedFolderIdTypeByName(ByVal sName As String) As DistinguishedFolderIdNameType
        Select Case sName.ToLowerInvariant()

            Case "msgfolderroot"
                Return DistinguishedFolderIdNameType.msgfolderroot
            Case Else
                Return DistinguishedFolderIdNameType.msgfolderroot

        End Select
    End Function

    ''' <summary>
    ''' Integer.Parse throws on empty, non-numeric or overflowing text, for example "3000000000".
    ''' The catch turns that into False and leaves oType unchanged.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As Integer, ByRef nm As XmlNamespaceManager) As Boolean
        Try
            oType = Integer.Parse(xItem.InnerText)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Enum.Parse is called without ignoreCase, so the text must match a member name with exact
    ''' casing. On failure oType keeps its previous value and False is returned.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As SyncFolderItemsScopeType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim success As Boolean = True
        Dim value As String = xItem.InnerText
        Try
            oType = [Enum].Parse(GetType(SyncFolderItemsScopeType), value)
        Catch ex As Exception
            success = False
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Tries an exact-case enum match first. If that fails, a lowercase fallback accepts only
    ''' newmailevent, so "NEWMAILEVENT" becomes NewMailEvent. Any other mismatch returns False.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As NotificationEventTypeType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim success As Boolean = True
        Dim value As String = xItem.InnerText
        Try
            oType = [Enum].Parse(GetType(NotificationEventTypeType), value)
        Catch ex As Exception
            Select Case value.ToLowerInvariant()
                Case "newmailevent"
                    oType = NotificationEventTypeType.NewMailEvent

                Case Else
                    success = False
            End Select

        End Try

        Return success
    End Function

    ''' <summary>
    ''' Dispatches on the first child's local name, compared in lowercase. Any name other than
    ''' distinguishedfolderid or folderid leaves fid.Item untouched and still returns True.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef fid As TargetFolderIdType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim success As Boolean = True
        If fid Is Nothing Then
            fid = New TargetFolderIdType()
        End If


        ' The first child must exist and be an element. A missing child makes LocalName throw, and
        ' a leading text node fails the cast.
        Dim xElement As XmlElement = xItem.FirstChild

        If xElement.LocalName.ToLowerInvariant() = "distinguishedfolderid" Then
            ' Starting from Nothing lets the callee allocate the DistinguishedFolderIdType before
            ' fid.Item takes it.
            Dim o As DistinguishedFolderIdType = Nothing
            success = Parse(xElement, o, nm)
            fid.Item = o
        ElseIf xItem.FirstChild.LocalName.ToLowerInvariant() = "folderid" Then
            ' This instance is made here, and the FolderIdType overload fills its Id and ChangeKey
            ' in place.
            Dim o As New FolderIdType()
            success = Parse(xElement, o, nm)
            fid.Item = o
        End If



        Return success
    End Function
    ''' <summary>
    ''' Reads the Id and ChangeKey attributes, then passes the t:Mailbox child to the mailbox
    ''' overload.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef fid As DistinguishedFolderIdType, ByRef nm As XmlNamespaceManager) As Boolean

        Dim success As Boolean = True
        If fid Is Nothing Then
            fid = New DistinguishedFolderIdType()
        End If

        For Each attribute As XmlAttribute In xItem.Attributes()
            ' Name includes any namespace prefix, so only unprefixed Id and ChangeKey attributes
            ' match.
            Select Case attribute.Name.ToLower()
                Case "id"
                    ' The value is lowercased before the case-sensitive Enum.Parse, so
                    ' "MsgFolderRoot" resolves to msgfolderroot. An unknown name throws
                    ' ArgumentException, which is not caught here.
                    fid.Id = CType([Enum].Parse(GetType(DistinguishedFolderIdNameType), attribute.Value.ToLowerInvariant()), DistinguishedFolderIdNameType)

                Case "changekey"
                    fid.ChangeKey = attribute.Value
            End Select
        Next

        ' SelectSingleNode throws if nm has no t prefix. When no Mailbox child exists, xMb is
        ' Nothing and is passed on as such.
        Dim xMb As XmlElement = xItem.SelectSingleNode("t:Mailbox", nm)
        Parse(xMb, fid.Mailbox, nm)

        Return success
    End Function


    ''' <summary>
    ''' Copies the Id and ChangeKey attribute text verbatim. An absent attribute leaves the existing
    ''' field value in place.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef fid As FolderIdType, ByRef nm As XmlNamespaceManager) As Boolean

        Dim success As Boolean = True

        If fid Is Nothing Then
            fid = New FolderIdType()
        End If

        For Each attribute As XmlAttribute In xItem.Attributes
            Select Case attribute.Name.ToLower()
                Case "id"
                    fid.Id = attribute.Value

                Case "changekey"
                    fid.ChangeKey = attribute.Value
            End Select
        Next

        Return success
    End Function

    ''' <summary>
    ''' Fills an occurrence id from its attributes, matched by lowercased name.
    ''' </summary>
    Public Shared Function ParseOccurence(ByVal xItem As XmlElement, ByRef id As OccurrenceItemIdType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim success As Boolean = True
        If id Is Nothing Then
            id = New OccurrenceItemIdType()
        End If

        For Each attribute As XmlAttribute In xItem.Attributes
            Select Case attribute.Name.ToLower()
                Case "recurringmasterid"
                    id.RecurringMasterId = attribute.Value
                Case "changekey"
                    id.ChangeKey = attribute.Value
                Case "instanceindex"
                    ' StringToInt writes into the ByRef InstanceIndex. Its outcome is not checked,
                    ' so success stays True.
                    EWSUtility.StringToInt(attribute.Value, id.InstanceIndex)
            End Select
        Next

        Return success
    End Function


    ''' <summary>
    ''' oType is not created here, so the caller must pass an instance, as the attachment-array
    ''' overload does. Children are cast to XmlElement.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As FileAttachmentType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim success As Boolean = True

        For Each xItem As XmlElement In xElement.ChildNodes


            Select Case xItem.LocalName.ToLower()

                Case "attachmentid"
                    ' The attachment id uses the two-argument overload, which takes no namespace
                    ' manager.
                    TypeParser.Parse(xItem, oType.AttachmentId)
                Case "contenttype"
                    oType.ContentType = xItem.InnerText

                Case "name"
                    oType.Name = xItem.InnerText

                Case "attachmentoriginalurl"
                    oType.AttachmentOriginalUrl = xItem.InnerText
                Case "content"
                    ' Content is Base64-decoded. Invalid Base64 raises FormatException, which
                    ' propagates to the caller.
                    oType.Content = System.Convert.FromBase64String(xItem.InnerText)
                Case "contentlocation"
                    oType.ContentLocation = xItem.InnerText
                Case "iscontactphoto"
                    ' StringToBool writes the parsed value into the ByRef field. Its return value
                    ' becomes the matching Specified flag, and the same pattern is used for
                    ' IsInline.
                    oType.IsContactPhotoSpecified = EWSUtility.StringToBool(xItem.InnerText, oType.IsContactPhoto)
                Case "isinline"
                    oType.IsInlineSpecified = EWSUtility.StringToBool(xItem.InnerText, oType.IsInline)

            End Select
        Next

        Return success
    End Function
    ''' <summary>
    ''' Only fileattachment children are collected, and other attachment kinds are skipped. The
    ''' array can therefore be shorter than the child count, for example 1 from two children.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType() As AttachmentType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim success As Boolean = True
        Dim list As New List(Of AttachmentType)()
        For Each xItem As XmlElement In xElement.ChildNodes


            Select Case xItem.LocalName.ToLower()
                Case "fileattachment"

                    Dim oFileAttachment As New FileAttachmentType()
                    TypeParser.Parse(xItem, oFileAttachment, nm)
                    list.Add(oFileAttachment)
            End Select
        Next

        ' The caller's array is replaced with a new one, and True is returned even when it is
        ' empty.
        oType = list.ToArray()

        Return success
    End Function


    ''' <summary>
    ''' Same attribute handling as the folder-id overload, creating the ItemIdType when it is
    ''' Nothing.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef id As ItemIdType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim success As Boolean = True
        If id Is Nothing Then
            id = New ItemIdType()
        End If

        For Each attribute As XmlAttribute In xItem.Attributes
            Select Case attribute.Name.ToLower()
                Case "id"
                    id.Id = attribute.Value
                Case "changekey"
                    id.ChangeKey = attribute.Value
            End Select
        Next

        Return success
    End Function
    ''' <summary>
    ''' Fills an attachment response shape from its child elements, creating the shape first when it
    ''' is Nothing.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef attachmentShape As AttachmentResponseShapeType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim success As Boolean = True
        If attachmentShape Is Nothing Then
            attachmentShape = New AttachmentResponseShapeType()
        End If


        For Each xItem As XmlElement In xElement.ChildNodes
            Select Case xItem.LocalName.ToLower()
                Case "additionalproperties"
                    TypeParser.Parse(xItem, attachmentShape.AdditionalProperties, nm)

                Case "bodytype"
                    TypeParser.Parse(xItem, attachmentShape.BodyType)
                    ' Set unconditionally, because the BodyTypeResponseType overload always
                    ' assigns some value.
                    attachmentShape.BodyTypeSpecified = True
                Case "filterhtmlcontent"

                    ' The Specified flags take StringToBool's return value, and the parsed boolean
                    ' lands in the ByRef field.
                    attachmentShape.FilterHtmlContentSpecified = EWSUtility.StringToBool(xItem.InnerText, attachmentShape.FilterHtmlContent)
                Case "includemimecontent"

                    attachmentShape.IncludeMimeContentSpecified = EWSUtility.StringToBool(xItem.InnerText, attachmentShape.IncludeMimeContent)


            End Select
        Next

        Return success
    End Function

    ''' <summary>
    ''' The text is matched in lowercase. Empty or unknown values such as "xml" fall back to Best,
    ''' so this overload never fails.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef bodytype As BodyTypeResponseType) As Boolean
        Dim success As Boolean = True

        Select Case xItem.InnerText.ToLower()
            Case "best"
                bodytype = BodyTypeResponseType.Best
            Case "html"
                bodytype = BodyTypeResponseType.HTML
            Case "text"
                bodytype = BodyTypeResponseType.Text
            Case Else
                bodytype = BodyTypeResponseType.Best
        End Select

        Return success
    End Function
    ''' <summary>
    ''' oType is not allocated here, so the caller must supply an instance. Bias, Name and Id are
    ''' copied as raw attribute strings.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As PeriodType) As Boolean
        Dim success As Boolean = True

        For Each xAttribute As XmlAttribute In xItem.Attributes
            Select Case xAttribute.LocalName.ToLowerInvariant()
                Case "bias"
                    oType.Bias = xAttribute.Value

                Case "name"
                    oType.Name = xAttribute.Value

                Case "id"
                    oType.Id = xAttribute.Value
            End Select
        Next

        Return success
    End Function

    ''' <summary>
    ''' Creates a fresh PeriodType for each child element before delegating, which satisfies the
    ''' single-period overload's need for an instance.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType() As PeriodType) As Boolean
        Dim success As Boolean = True
        Dim list As New List(Of PeriodType)()
        For Each xPeriod As XmlElement In xItem
            Dim oPeriod As New PeriodType()
            TypeParser.Parse(xPeriod, oPeriod)
            list.Add(oPeriod)
        Next

        oType = list.ToArray()
        Return success
    End Function


    ''' <summary>
    ''' Bias and DayOrder go through StringToInt and Month through StringToShort into the ByRef
    ''' fields. DayOfWeek, Time and Year are stored as text.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As SerializableTimeZoneTime) As Boolean
        Dim success As Boolean = True
        If oType Is Nothing Then
            oType = New SerializableTimeZoneTime()
        End If

        For Each xChild As XmlElement In xItem.ChildNodes
            Select Case xChild.LocalName.ToLowerInvariant()
                Case "bias"
                    EWSUtility.StringToInt(xChild.InnerText, oType.Bias)
                Case "dayofweek"
                    oType.DayOfWeek = xChild.InnerText

                Case "dayorder"
                    EWSUtility.StringToInt(xChild.InnerText, oType.DayOrder)
                Case "month"
                    EWSUtility.StringToShort(xChild.InnerText, oType.Month)
                Case "time"
                    oType.Time = xChild.InnerText
                Case "year"
                    oType.Year = xChild.InnerText

            End Select
        Next

        Return success
    End Function

    ''' <summary>
    ''' DaylightTime and StandardTime are passed ByRef, so the nested overload creates them when
    ''' they are Nothing.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As SerializableTimeZone) As Boolean
        Dim success As Boolean = True

        If oType Is Nothing Then
            oType = New SerializableTimeZone()
        End If

        For Each xChild As XmlElement In xItem.ChildNodes
            Select Case xChild.LocalName.ToLowerInvariant()
                Case "daylighttime"
                    Parse(xChild, oType.DaylightTime)
                Case "standardtime"
                    Parse(xChild, oType.StandardTime)
                Case "bias"
                    EWSUtility.StringToInt(xChild.InnerText, oType.Bias)

            End Select
        Next

        Return success
    End Function


    ''' <summary>
    ''' A Kind attribute equal to "period" in any casing gives Period. Every other value, for
    ''' example "group" or "x", gives Group.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As TransitionTargetType) As Boolean
        Dim success As Boolean = True

        If oType Is Nothing Then
            oType = New TransitionTargetType()
        End If

        For Each xAttribute As XmlAttribute In xItem.Attributes()
            Select Case xAttribute.LocalName.ToLowerInvariant()
                Case "kind"
                    If xAttribute.Value.ToLowerInvariant() = "period" Then
                        oType.Kind = TransitionTargetKindType.Period
                    Else
                        oType.Kind = TransitionTargetKindType.Group
                    End If

            End Select
        Next
        ' InnerText joins all descendant text, so any markup inside the element is flattened into
        ' Value.
        oType.Value = xItem.InnerText

        Return success
    End Function

    ''' <summary>
    ''' The To child goes to the TransitionTargetType overload. TimeOffset, Month, DayOfWeek and
    ''' Occurrence are assigned their element text.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As RecurringDayTransitionType) As Boolean
        Dim success As Boolean = True

        If oType Is Nothing Then
            oType = New RecurringDayTransitionType()
        End If

        For Each xChild As XmlElement In xItem.ChildNodes
            Select Case xChild.LocalName.ToLowerInvariant()
                Case "to"
                    Parse(xChild, oType.To)

                Case "timeoffset"
                    oType.TimeOffset = xChild.InnerText

                Case "month"
                    oType.Month = xChild.InnerText

                Case "dayofweek"
                    oType.DayOfWeek = xChild.InnerText
                Case "occurrence"
                    oType.Occurrence = xChild.InnerText

            End Select
        Next

        Return success
    End Function


    ''' <summary>
    ''' To and DateTime are each delegated to the overload that matches the property's type.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As AbsoluteDateTransitionType) As Boolean
        Dim success As Boolean = True

        If oType Is Nothing Then
            oType = New AbsoluteDateTransitionType()
        End If
        For Each xChild As XmlElement In xItem.ChildNodes
            Select Case xChild.LocalName.ToLowerInvariant()
                Case "to"
                    Parse(xChild, oType.To)

                Case "datetime"
                    Parse(xChild, oType.DateTime)
            End Select
        Next

        Return success
    End Function


    ''' <summary>
    ''' Only the To child is read, and other children are ignored.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As TransitionType) As Boolean
        Dim success As Boolean = True

        If oType Is Nothing Then
            oType = New TransitionType()
        End If
        For Each xChild As XmlElement In xItem.ChildNodes
            Select Case xChild.LocalName.ToLowerInvariant()
                Case "to"
                    Parse(xChild, oType.To)
            End Select
        Next

        Return success
    End Function

    ''' <summary>
    ''' Only makes sure an instance exists. Nothing is read from xItem and True is returned.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As RecurringDateTransitionType) As Boolean
        Dim success As Boolean = True

        If oType Is Nothing Then
            oType = New RecurringDateTransitionType()
        End If

        Return success
    End Function

End Class
