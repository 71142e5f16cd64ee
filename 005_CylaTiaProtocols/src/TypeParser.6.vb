' Turns EWS permission, calendar-permission, extended-property, message and dictionary-entry XML
' elements into the matching protocol objects. Each overload walks an element's children and
' matches their lower-cased local names. Set overloads find their one wrapper child and pass it to
' a collection overload, and collection overloads call the single-item overload for each matching
' child and return an array, so data flows from set to array to item. Objects are passed ByRef:
' most overloads create the object when given Nothing, and VB copies results back into properties
' passed as ByRef arguments. Enum text that fails to parse falls back to a fixed member instead of
' failing the call.
Imports System.Xml
Imports CylaTia.Protocols.EWS

Partial Public Class TypeParser

  ''' <summary>
  ''' Fills a PermissionType from its child elements and ignores unknown children. Any exception
  ''' that escapes the per-child handling, such as a non-element child failing the XmlElement cast,
  ''' resets PermissionLevel to None and returns False, which makes the array overload drop the
  ''' entry.
  ''' </summary>
  Public Shared Function Parse( _
                          ByVal xItem As System.Xml.XmlElement, _
                          ByRef item As PermissionType, _
                          ByRef nm As System.Xml.XmlNamespaceManager) _
                      As Boolean

    Dim bResult As Boolean = True

    If (item Is Nothing) Then
      ' Creating the object here lets callers pass Nothing, as the array overload does, and
      ' receive a new instance through the ByRef argument.
      item = New PermissionType
    End If

    Try
      Dim iEnum As IEnumerator
      iEnum = xItem.ChildNodes.GetEnumerator()
      While iEnum.MoveNext()
        Dim XmlNode As XmlElement = CType(iEnum.Current, XmlElement)
        ' Matching uses the local name only and ignores case, so namespace prefixes do not matter
        ' here and nm is only passed on to nested overloads.
        Select Case XmlNode.LocalName.ToLowerInvariant()
          Case "userid"
            ' UserId is a property passed ByRef, so VB copies the value the nested overload
            ' produces back into it after the call.
            Parse(XmlNode, item.UserId, nm)
          Case "permissionlevel"
            Try
              ' Enum.Parse is case-sensitive here, so the text must match a member name exactly or
              ' be numeric. Anything else leaves the level at None rather than failing the whole
              ' permission.
              item.PermissionLevel = System.Enum.Parse(GetType(PermissionLevelType), XmlNode.InnerText)
            Catch ex As Exception
              item.PermissionLevel = PermissionLevelType.None
            End Try

          Case "cancreateitems"
            ' The boolean is written through the ByRef argument and the helper's return value
            ' becomes the Specified flag, so the flag follows the helper's result instead of being
            ' forced to True.
            item.CanCreateItemsSpecified = ParseBoolean(XmlNode, item.CanCreateItems)

          Case "cancreatesubfolders"
            item.CanCreateSubFoldersSpecified = ParseBoolean(XmlNode, item.CanCreateSubFolders)

          Case "isfoldervisible"
            item.IsFolderVisibleSpecified = ParseBoolean(XmlNode, item.IsFolderVisible)

          Case "isfoldercontact"
            item.IsFolderContactSpecified = ParseBoolean(XmlNode, item.IsFolderContact)

          Case "edititems"
            ' Specified is set before parsing, so an unrecognised action text still marks the
            ' field present, with the value None.
            item.EditItemsSpecified = True
            Try
              item.EditItems = System.Enum.Parse(GetType(PermissionActionType), XmlNode.InnerText)
            Catch ex As Exception
              item.EditItems = PermissionActionType.None
            End Try

          Case "deleteitems"
            item.DeleteItemsSpecified = True
            Try
              item.DeleteItems = System.Enum.Parse(GetType(PermissionActionType), XmlNode.InnerText)
            Catch ex As Exception
              item.DeleteItems = PermissionActionType.None
            End Try


          Case "readitems"
            Try
              item.ReadItems = System.Enum.Parse(GetType(PermissionReadAccessType), XmlNode.InnerText)
            Catch ex As Exception
              item.ReadItems = PermissionReadAccessType.None
            End Try
            ' Set after the Try, but with the same effect as above: ReadItems counts as present
            ' even when it fell back to None.
            item.ReadItemsSpecified = True

          Case "isfolderowner"
            item.IsFolderOwnerSpecified = ParseBoolean(XmlNode, item.IsFolderOwner)

        End Select

      End While

    Catch ex As Exception
      item.PermissionLevel = PermissionLevelType.None
      Return False

    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Collects each CalendarPermission child into an array and keeps only the entries whose nested
  ''' parse returns True.
  ''' </summary>
  Public Shared Function Parse( _
                ByVal xItem As System.Xml.XmlElement, _
                ByRef item As CalendarPermissionType(), _
                ByRef nm As System.Xml.XmlNamespaceManager) _
            As Boolean

    Dim bResult As Boolean = True

    Dim CalenderPermissionList As New List(Of CalendarPermissionType)

    ' An exception stops the walk but is swallowed, so children read before it are still returned
    ' and the method still reports True.
    Try
      Dim iEnum As IEnumerator
      iEnum = xItem.ChildNodes.GetEnumerator()
      While iEnum.MoveNext()
        Dim XmlNode As XmlElement = CType(iEnum.Current, XmlElement)
        Select Case XmlNode.LocalName.ToLowerInvariant()
          Case "calendarpermission"
            Dim CalendarPermission As CalendarPermissionType = Nothing

            If (Parse(XmlNode, CalendarPermission, nm) = True) Then
              CalenderPermissionList.Add(CalendarPermission)
            End If
         End Select
      End While

    Catch ex As Exception
    End Try

    ' The array is always assigned, so a wrapper with no matching children yields an empty array,
    ' not Nothing.
    item = CalenderPermissionList.ToArray()

    Return bResult
  End Function
  ''' <summary>
  ''' Collects Permission children into an array. The PermissionType overload returns False only
  ''' when it throws, so for three children where the second holds a non-element node, the result
  ''' has two entries.
  ''' </summary>
  Public Shared Function Parse( _
                        ByVal xItem As System.Xml.XmlElement, _
                        ByRef item As PermissionType(), _
                        ByRef nm As System.Xml.XmlNamespaceManager) _
                    As Boolean

    Dim bResult As Boolean = True

    Dim PermissionList As New List(Of PermissionType)

    Try
      Dim iEnum As IEnumerator
      iEnum = xItem.ChildNodes.GetEnumerator()
      While iEnum.MoveNext()
        Dim XmlNode As XmlElement = CType(iEnum.Current, XmlElement)
        Select Case XmlNode.LocalName.ToLowerInvariant()
          Case "permission"
            ' Starting each child at Nothing makes the item overload allocate a new PermissionType
            ' every time, so list entries never share an instance.
            Dim PermissionType As PermissionType = Nothing

            If (Parse(XmlNode, PermissionType, nm) = True) Then
              PermissionList.Add(PermissionType)
            End If
        End Select
      End While

    Catch ex As Exception
    End Try

    item = PermissionList.ToArray()

    Return bResult
  End Function


  ''' <summary>
  ''' Finds the CalendarPermissions wrapper and lets the array overload replace
  ''' item.CalendarPermissions. It returns False only when this loop itself throws, since the array
  ''' overload swallows its own errors.
  ''' </summary>
  Public Shared Function Parse( _
                        ByVal xItem As System.Xml.XmlElement, _
                        ByRef item As CalendarPermissionSetType, _
                        ByRef nm As System.Xml.XmlNamespaceManager) _
                    As Boolean

    Dim bResult As Boolean = True

    If (item Is Nothing) Then
      item = New CalendarPermissionSetType
    End If

    Try
      Dim iEnum As IEnumerator
      iEnum = xItem.ChildNodes.GetEnumerator()
      While iEnum.MoveNext()
        Dim XmlNode As XmlElement = CType(iEnum.Current, XmlElement)
        Select Case XmlNode.LocalName.ToLowerInvariant()

          Case "calendarpermissions"
            ' A second CalendarPermissions child would replace the first array rather than append
            ' to it.
            Parse(XmlNode, item.CalendarPermissions, nm)

        End Select
      End While

    Catch ex As Exception
      bResult = False
    End Try

    Return bResult

  End Function
  ''' <summary>
  ''' Same shape as the calendar set above, for the Permissions wrapper and item.Permissions.
  ''' </summary>
  Public Shared Function Parse( _
                        ByVal xItem As System.Xml.XmlElement, _
                        ByRef item As PermissionSetType, _
                        ByRef nm As System.Xml.XmlNamespaceManager) _
                    As Boolean

    Dim bResult As Boolean = True

    If (item Is Nothing) Then
      item = New PermissionSetType
    End If

    Try
      Dim iEnum As IEnumerator
      iEnum = xItem.ChildNodes.GetEnumerator()
      While iEnum.MoveNext()
        Dim XmlNode As XmlElement = CType(iEnum.Current, XmlElement)
        Select Case XmlNode.LocalName.ToLowerInvariant()

          Case "permissions"
            Parse(XmlNode, item.Permissions, nm)
        End Select
      End While

    Catch ex As Exception
      bResult = False
    End Try

    Return bResult

  End Function


  ''' <summary>
  ''' Fills an existing ExtendedPropertyType; there is no Nothing check, so the caller must pass an
  ''' instance. The Value and Values branches read ExtendedFieldURI.PropertyType, so the
  ''' ExtendedFieldURI child must come before them for the value to be typed by this element's own
  ''' URI. There is no Catch, so exceptions reach the caller.
  ''' </summary>
  Public Shared Function Parse( _
                      ByVal xItem As System.Xml.XmlElement, _
                      ByRef item As ExtendedPropertyType) As Boolean

    Dim bResult As Boolean = True

    Try
      Dim iEnum As IEnumerator
      iEnum = xItem.ChildNodes.GetEnumerator()
      While iEnum.MoveNext()
        Dim XmlNode As XmlElement = CType(iEnum.Current, XmlElement)
        Dim s As String = XmlNode.LocalName.ToLowerInvariant()
        Select Case s
          Case "extendedfielduri"
            Parse(XmlNode, item.ExtendedFieldURI)

          Case "value"
            With item
              Select Case .ExtendedFieldURI.PropertyType
                Case MapiPropertyTypeType.Integer
                  Dim sValue As String = XmlNode.InnerText
                  Dim v As Integer = .Item
                  ' TryParse resets v to 0 when the text is not an integer, so the starting value
                  ' from .Item is overwritten either way. For example, "12" stores 12 and "abc"
                  ' stores 0.
                  Integer.TryParse(sValue, v)
                  .Item = v

                Case MapiPropertyTypeType.SystemTime
                  Dim sValue As String = XmlNode.InnerText
                  Try
                    ' A date that EWSUtility.ParseDate rejects with an exception leaves Item
                    ' unchanged.
                    .Item = EWSUtility.ParseDate(sValue)
                  Catch ex As Exception
                  End Try

                Case MapiPropertyTypeType.Short
                  Dim sValue As String = XmlNode.InnerText
                  Dim v As Short = .Item
                  Short.TryParse(sValue, v)
                  .Item = v

                Case MapiPropertyTypeType.Double
                  Dim sValue As String = XmlNode.InnerText
                  Dim v As Double = .Item
                  ' Double.TryParse uses the current culture, so the decimal separator the text
                  ' needs depends on the thread culture.
                  Double.TryParse(sValue, v)
                  .Item = v

                Case MapiPropertyTypeType.Long
                  Dim sValue As String = XmlNode.InnerText
                  Dim v As Long = .Item
                  Long.TryParse(sValue, v)
                  .Item = v

                Case MapiPropertyTypeType.String
                  Dim sValue As String = XmlNode.InnerText
                  .Item = sValue

                Case MapiPropertyTypeType.Boolean
                  Dim sValue As String = XmlNode.InnerText
                  Dim v As Boolean = .Item
                  ' Boolean.TryParse accepts "true" and "false" in any case, but not "1" or "0",
                  ' which store False.
                  Boolean.TryParse(sValue, v)
                  .Item = v

                ' StringArray values are read from the Values element below, so a single Value
                ' child of this type is ignored.
                Case MapiPropertyTypeType.StringArray

              End Select

            End With

            Exit Select
          Case "values"
            ' Only StringArray properties are read from Values; for any other type the element is
            ' skipped.
            Select Case item.ExtendedFieldURI.PropertyType
              Case MapiPropertyTypeType.StringArray
                Dim ValueList As New List(Of String)
                Dim iValueEnum As IEnumerator
                iValueEnum = XmlNode.ChildNodes.GetEnumerator()
                While iValueEnum.MoveNext()
                  Dim ValueXmlNode As XmlElement = CType(iValueEnum.Current, XmlElement)
                  ' Each child adds its InnerText whatever its name, so
                  ' <Values><String>a</String><String>b</String></Values> becomes {"a", "b"}. A
                  ' non-element child fails the cast and throws to the caller.
                  ValueList.Add(ValueXmlNode.InnerText)
                End While

                item.Item = ValueList.ToArray()

            End Select
            Exit Select

        End Select


      End While

    Finally

    End Try

    Return bResult

  End Function

  ''' <summary>
  ''' Fills a MessageType from its child elements, passing nested structures to other overloads and
  ''' helpers. Nothing here catches exceptions, so a failure in any child propagates to the caller;
  ''' otherwise the method returns True.
  ''' </summary>
  Public Shared Function Parse( _
                        ByVal xItem As System.Xml.XmlElement, _
                        ByRef item As MessageType, _
                        ByRef nm As System.Xml.XmlNamespaceManager) _
                    As Boolean

    Dim bResult As Boolean = True

    If (item Is Nothing) Then
      item = New MessageType
    End If

    Dim iEnum As IEnumerator
    iEnum = xItem.ChildNodes.GetEnumerator()
    While iEnum.MoveNext()
      Dim XmlNode As XmlElement = CType(iEnum.Current, XmlElement)
      Select Case XmlNode.LocalName.ToLowerInvariant()
        Case "mimecontent"
          Parse(XmlNode, item.MimeContent, nm)
        Case "sensitivity"
          ParseSensitivity(XmlNode, item.Sensitivity, nm)
        Case "categories"
          ParseStringArray(XmlNode, item.Categories, nm)
        Case "importance"
          ParseImportance(XmlNode, item.Importance, nm)
          ' ImportanceSpecified is forced to True after the helper runs, whatever it parsed.
          item.ImportanceSpecified = True
        Case "extendedproperty"
          Dim ep As New ExtendedPropertyType
          ' Each ExtendedProperty child replaces the array with a new one-element array, so after
          ' the loop it holds only the last such child.
          Parse(XmlNode, ep)
          Dim epl As New List(Of ExtendedPropertyType)
          epl.Add(ep)
          item.ExtendedProperty = epl.ToArray()

        Case "flag"
          Parse(XmlNode, item.Flag, nm)

        Case "torecipients"
          Parse(XmlNode, item.ToRecipients, nm)
        Case "ccrecipients"
          Parse(XmlNode, item.CcRecipients, nm)
        Case "bccrecipients"
          Parse(XmlNode, item.BccRecipients, nm)

        Case "isdeliveryreceiptrequested"
          ' The element's content is not read; the flag is cleared whenever this element appears.
          item.IsDeliveryReceiptRequestedSpecified = False

        Case "from"
          Parse(XmlNode, item.From, nm)

        Case "isread"
          ' IsRead receives the parsed value through ByRef, and the helper's return value decides
          ' IsReadSpecified.
          item.IsReadSpecified = EWSUtility.StringToBool(XmlNode.InnerText, item.IsRead)

        Case "itemclass"
          item.ItemClass = XmlNode.InnerText

        Case "subject"
          item.Subject = XmlNode.InnerText

        Case "body"
          Parse(XmlNode, item.Body)
      End Select
    End While

    Return bResult

  End Function


  ''' <summary>
  ''' Maps the element text to a MailboxTypeType member. Text that Enum.Parse rejects becomes
  ''' Mailbox and the method still returns True, so callers cannot tell a fallback from a parsed
  ''' value.
  ''' </summary>
  Public Shared Function Parse( _
                        ByVal xItem As System.Xml.XmlElement, _
                        ByRef item As MailboxTypeType) _
                    As Boolean

    Dim bResult As Boolean = True

    Try
      item = System.Enum.Parse(GetType(MailboxTypeType), xItem.InnerText)
    Catch ex As Exception
      item = MailboxTypeType.Mailbox
    End Try

    Return bResult

  End Function
  ''' <summary>
  ''' The three key parsers below read an attribute and share one shape. An exact, case-sensitive
  ''' member name or numeric text parses, and anything else becomes a fixed default (EmailAddress1,
  ''' MobilePhone or Business) while True is returned.
  ''' </summary>
  Public Shared Function ParseEmailAddressType( _
                          ByVal xItem As System.Xml.XmlAttribute, _
                          ByRef item As EmailAddressKeyType) _
                      As Boolean

    Dim bResult As Boolean = True

    Try
      item = System.Enum.Parse(GetType(EmailAddressKeyType), xItem.InnerText)
    Catch ex As Exception
      item = EmailAddressKeyType.EmailAddress1
    End Try

    Return bResult

  End Function

  Public Shared Function ParsePhoneNumberType( _
                          ByVal xItem As System.Xml.XmlAttribute, _
                          ByRef item As PhoneNumberKeyType) _
                      As Boolean

    Dim bResult As Boolean = True

    Try
      item = System.Enum.Parse(GetType(PhoneNumberKeyType), xItem.InnerText)
    Catch ex As Exception
      item = PhoneNumberKeyType.MobilePhone
    End Try

    Return bResult

  End Function

  Public Shared Function ParsePhysicalAddressType( _
                          ByVal xItem As System.Xml.XmlAttribute, _
                          ByRef item As PhysicalAddressKeyType) _
                      As Boolean

    Dim bResult As Boolean = True

    Try
      item = System.Enum.Parse(GetType(PhysicalAddressKeyType), xItem.InnerText)
    Catch ex As Exception
      item = PhysicalAddressKeyType.Business
    End Try

    Return bResult

  End Function

  ''' <summary>
  ''' Reads Key and Name from attributes and the address from the element text. Attribute names
  ''' match regardless of case, and other attributes are ignored.
  ''' </summary>
  Public Shared Function Parse( _
                          ByVal xItem As System.Xml.XmlElement, _
                          ByRef item As EmailAddressDictionaryEntryType) _
                      As Boolean

    Dim bResult As Boolean = True

    If (item Is Nothing) Then
      item = New EmailAddressDictionaryEntryType
    End If

    For Each xAtt As System.Xml.XmlAttribute In xItem.Attributes
      Select Case xAtt.LocalName.ToLowerInvariant()
        Case "key"
          ' Key is a property passed ByRef, so the enum parsed or defaulted by
          ' ParseEmailAddressType is copied back after the call.
          ParseEmailAddressType(xAtt, item.Key)
        Case "name"
          item.Name = xAtt.Value
      End Select
    Next

    item.Value = xItem.InnerText

    Return bResult
  End Function


  Public Shared Function Parse( _
                      ByVal xItem As System.Xml.XmlElement, _
                      ByRef item As EmailAddressDictionaryEntryType()) _
                  As Boolean

    Dim bResult As Boolean = True

    Dim EmailList As New List(Of EmailAddressDictionaryEntryType)

    ' The loop variable is typed XmlElement, so a non-element child raises an invalid-cast
    ' exception, and with no Try here it reaches the caller.
    For Each XmlNode As System.Xml.XmlElement In xItem.ChildNodes()
      Select Case XmlNode.LocalName.ToLowerInvariant()
        Case "entry"
          ' A new entry per child keeps entries independent, since the item overload only
          ' allocates when given Nothing.
          Dim Email As New EmailAddressDictionaryEntryType
          Parse(XmlNode, Email)
          EmailList.Add(Email)
      End Select
    Next

    item = EmailList.ToArray()

    Return bResult

  End Function


  ''' <summary>
  ''' IM address entries read only the Key attribute and the element text; a Name attribute is not
  ''' read here.
  ''' </summary>
  Public Shared Function Parse( _
                          ByVal xItem As System.Xml.XmlElement, _
                          ByRef item As ImAddressDictionaryEntryType) _
                      As Boolean

    Dim bResult As Boolean = True

    If (item Is Nothing) Then
      item = New ImAddressDictionaryEntryType
    End If

    For Each xAtt As System.Xml.XmlAttribute In xItem.Attributes
      Select Case xAtt.LocalName.ToLowerInvariant()
        Case "key"
          Try
            item.Key = System.Enum.Parse(GetType(ImAddressKeyType), xAtt.InnerText)
          Catch ex As Exception
            ParsePhysicalAddressType(xAtt, item.Key)
          End Try
      End Select
    Next

    item.Value = xItem.InnerText

    Return bResult
  End Function

End Class
