' Works out a setting's current value as a string by splitting its expanded source on colons and
' switching on the first segment. Depending on that segment, it reads the registry, global,
' postoffice or mailbox system options, list, domain, mailbox or login records, annotation files
' or filter scripts. The optional parameter dictionary carries the context for the lookup, such as
' postoffice, mailbox, list or domain names, plus values of related controls. A few sources fall
' back to the setting's DefaultValue when the stored value is empty. Any branch that finds nothing
' leaves the result empty, and path controls get converted to long path form at the end. A plain
' name/value holder and an output format enum sit alongside.
Imports System.Xml.Serialization
Imports CylaTia.Administration
Imports System.Xml
Imports System.io

Imports CylaTia.Administration.Settings
Imports CylaTia.MailboxSearching

Namespace Administration

	Partial Public Class Settings
		Partial Public Class Setting


			''' <summary>
			''' States for ControlState; this method only ever assigns Overridden, when a mailbox
			''' value is taken from a dependent control rather than from the mailbox's own option.
			''' </summary>
			Private Enum ControlEnabledState
				Disabled = 0
				Enabled = 1
				Overridden = 2
			End Enum

			''' <summary>
			''' Obtains the value for the given setting from its source
			''' </summary>
			Public Function GetSettingValue(Optional ByVal dicParams As Dictionary(Of String, String) = Nothing) As String

				''' Obtain the value of the setting.
				Dim sValue As String = ""
				' The host is resolved once from the parameters and passed to every system option
				' call and record lookup below, except the global Geo-Login-Restriction read.
				Dim sHost As String = GetSettingsHost(dicParams)


				Dim lReturnValue As Integer = 1

				''' Expand the source syntax if not already done.
				If Not SourceExpanded Then ExpandSettingSource(Me)
				''' Get the Datasource.
				Dim aSourceComponents() As String = Split(source, ":")
				''' Depending on the DataSource, obtain the value.
				Select Case aSourceComponents(0)
					' The whole split array is passed on, so the registry reader can use the
					' segments after "registry".
					Case "registry"
						sValue = GetSettingValue_Registry(aSourceComponents)
					Case "global"
						' The restriction list key is built from the type held in the parameters,
						' so a type of "Whitelist" reads "Geo-Login-Whitelist", and a parameter
						' dictionary without the type key reads "Geo-Login-Blacklist".
						If (keyname = "Geo-Login-Restriction") Then
							Dim scope As String = ""
							If dicParams IsNot Nothing Then
								If Not dicParams.TryGetValue("sysGeo-Login-RestrictionType", scope) Then
									scope = "Blacklist"
								End If
							End If

							sValue = SystemOption.GetSystemOption(SystemOptionScope.SystemGlobal, "GLOBAL", "Geo-Login-" & scope, "", "")
						ElseIf (keyname = "Geo-Login-RestrictionType") Then
							' The restriction type is not stored directly; it is inferred from the
							' blacklist option, where a value of "*" (block everything) means
							' whitelist mode, and any other value, including empty, means
							' blacklist mode.
							Dim geoValue As String = SystemOption.GetSystemOption(SystemOptionScope.SystemGlobal, "GLOBAL", "Geo-Login-Blacklist", "", sHost)
							If (geoValue = "*") Then
								sValue = "Whitelist"
							Else
								sValue = "Blacklist"
							End If
						Else
							' For every other global key an empty stored value falls back to
							' DefaultValue.
							sValue = SystemOption.GetSystemOption(SystemOptionScope.SystemGlobal, "GLOBAL", keyname, "", sHost)
							If String.IsNullOrEmpty(sValue) Then
								sValue = DefaultValue
							End If
						End If

					' Postoffice settings need a non-empty "Postoffice" parameter; without one,
					' sValue stays empty.
					Case "postoffice"
						If dicParams IsNot Nothing Then
							Dim postoffice As String = ""
							dicParams.TryGetValue("Postoffice", postoffice)
							If ((postoffice <> "")) Then

								' Same type-driven key choice as the global case, but the lookup
								' uses the postoffice scope and the postoffice name, with
								' "poGeo-Login-RestrictionType" as the type parameter.
								If (keyname = "Geo-Login-Restriction") Then
									Dim Scope As String = ""
									If dicParams IsNot Nothing Then
										If Not dicParams.TryGetValue("poGeo-Login-RestrictionType", Scope) Then
											Scope = "Blacklist"
										End If
									End If
									sValue = SystemOption.GetSystemOption(SystemOptionScope.Postoffice, postoffice, "Geo-Login-" & Scope, "", sHost)
								ElseIf (keyname = "Geo-Login-RestrictionType") Then
									' Mirrors the global rule: a postoffice blacklist of "*"
									' reports "Whitelist", anything else "Blacklist".
									Dim geoValue As String = SystemOption.GetSystemOption(SystemOptionScope.Postoffice, postoffice, "Geo-Login-Blacklist", "", sHost)
									If (geoValue = "*") Then
										sValue = "Whitelist"
									Else
										sValue = "Blacklist"
									End If
								ElseIf (keyname = "Enabled") Then ''  support to get postoffice status for postoffice forwarding
									' The Enabled key is answered from the postoffice record's
									' Status rather than from a system option; if GetPostoffice
									' fails, sValue stays empty.
									Dim oPostOffice As New Postoffice()

									Try
										With oPostOffice
											.Host = sHost
											.Name = postoffice
											.Account = postoffice
											.Status = -1
											If oPostOffice.GetPostoffice() Then
												sValue = .Status
											End If
										End With
									Finally
										' Disposal sits in Finally so the record object is
										' released even when the lookup throws.
										If oPostOffice IsNot Nothing Then oPostOffice.Dispose()
									End Try
								Else
									' Here DefaultValue goes straight into GetSystemOption as its
									' default argument, instead of being applied afterwards as in
									' the global and mailbox branches.
									sValue = SystemOption.GetSystemOption(SystemOptionScope.Postoffice, postoffice, keyname, DefaultValue, sHost)
								End If
								lReturnValue = 1
							Else

								lReturnValue = 0
							End If
						End If

					Case "rdnsblacklists"
						' Both blacklist sources share GetRDNSBlackLists, with 1 or 2 selecting
						' which list, and the entries come back joined by commas.
						sValue = SerializeValueList(GetRDNSBlackLists(dicParams, 1), ",")
						lReturnValue = 1

					Case "urlblacklists"
						sValue = SerializeValueList(GetRDNSBlackLists(dicParams, 2), ",")
						lReturnValue = 1

					' A list lookup needs both the "Postoffice" and "ListName" parameters to be
					' non-empty; otherwise sValue stays empty.
					Case "list"
						If dicParams IsNot Nothing Then
							Dim sName As String = ""
							Dim postoffice As String = ""
							dicParams.TryGetValue("Postoffice", postoffice)
							dicParams.TryGetValue("ListName", sName)
							If ((postoffice <> "") And (sName <> "")) Then
								' The fields are preset to empty strings or -1 before GetList; the
								' value copied out is whatever the object holds after GetList
								' returns 1.
								Dim oObject As New List
								Try
									With oObject
										.Host = sHost
										.AccountName = postoffice
										.ListName = sName
										.Description = ""
										.FooterAnnotation = ""
										.FooterAnnotationStatus = -1
										.HeaderAnnotation = ""
										.HeaderAnnotationStatus = -1
										.ListAddress = ""
										.ListName = ""

										.ListStatus = -1
										.ListType = -1

										.ModeratorAddress = ""

										If (.GetList() = 1) Then
											lReturnValue = 1

											Select id
												' The control id picks one property of the fetched
												' list, and numeric properties are converted to
												' strings on assignment; an id with no case leaves
												' sValue empty.
												Case "listListType"
													sValue = .ListType
												Case "listAccountName"
													sValue = .AccountName
												Case "listListName"
													sValue = .ListName
												Case "listDescription"
													sValue = .Description
												Case "listListStatus"
													sValue = .ListStatus
												Case "listHeaderAnnotationStatus"
													sValue = .HeaderAnnotationStatus
												Case "listHeaderAnnotation"
													sValue = .HeaderAnnotation
												Case "listFooterAnnotationStatus"
													sValue = .FooterAnnotationStatus
												Case "listFooterAnnotation"
													sValue = .FooterAnnotation
												Case "listModeratorAddress"
													sValue = .ModeratorAddress
												Case "listListAddress"
													sValue = .ListAddress
												Case "listSubscribeMessageFileStatus"
													sValue = .SubscribeMessageFileStatus
												Case "listSubscribeMessageFile"
													sValue = .SubscribeMessageFile
												Case "listUnsubscribeMessageFileStatus"
													sValue = .UnsubscribeMessageFileStatus
												Case "listUnsubscribeMessageFile"
													sValue = .UnsubscribeMessageFile
												Case "listSubjectSuffixStatus"
													sValue = .SubjectSuffixStatus
												Case "listSubjectSuffix"
													sValue = .SubjectSuffix
												Case "listSubjectPrefixStatus"
													sValue = .SubjectPrefixStatus
												Case "listSubjectPrefix"
													sValue = .SubjectPrefix
												Case "listOwner"
													sValue = .Owner
												Case "listHelpMessageFileStatus"
													sValue = .HelpMessageFileStatus
												Case "listHelpMessageFile"
													sValue = .HelpMessageFile
												Case "listRemovalMessageFileStatus"
													sValue = .RemovalMessageFileStatus
												Case "listRemovalMessageFile"
													sValue = .RemovalMessageFile
												Case "listReplyToMode"
													sValue = .ReplyToMode
												Case "listMaxMessageSize"
													sValue = .MaxMessageSize
												Case "listPostingMode"
													sValue = .PostingMode
												Case "listSubScriptionMode"
													sValue = .SubScriptionMode
												Case "listAuthenticationMode"
													sValue = .AuthenticationMode
												Case "listPassword"
													sValue = .Password
												Case "listDigestMode"
													sValue = .DigestMode
												Case "listDigestMailbox"
													sValue = .DigestMailbox
												Case "listDigestAnnotationMode"
													sValue = .DigestAnnotationMode
												Case "listDigestAttachmentMode"
													sValue = .DigestAttachmentMode
												Case "listDigestMessageSeparationMode"
													sValue = .DigestMessageSeparationMode
												Case "listDigestSchedulingStatus"
													sValue = .DigestSchedulingStatus
												Case "listDigestSchedulingMode"
													sValue = .DigestSchedulingMode
												Case "listDigestSchedulingInterval"
													sValue = .DigestSchedulingInterval
												Case "listFromAddressMode"
													sValue = .FromAddressMode
											End Select
										End If
									End With
								Finally
									If (oObject IsNot Nothing) Then
										oObject.Dispose()
									End If
								End Try
							End If
						End If
					' A domain lookup needs a non-empty "Domain" parameter and maps only three
					' ids, so any other id under this source returns empty.
					Case "domain"
						If dicParams IsNot Nothing Then
							Dim sDomain As String = ""
							dicParams.TryGetValue("Domain", sDomain)
							If ((sDomain <> "")) Then
								Dim oDomain As New Domain
								Try
									With oDomain
										.Host = sHost
										.AccountName = ""
										.DomainName = sDomain
										.Status = -1
										.DomainRedirectionStatus = -1
										.DomainRedirectionHosts = ""
										.RetainMode = -1
										.PollForMessages = -1
										.UpStreamHost = ""
										.PollInterval = -1
										.AliasMode = -1
										.AliasName = ""

										If (.GetDomain() = 1) Then
											lReturnValue = 1

											Select Case id
												Case "domainStatus"
													sValue = .Status
												Case "domainRedirectionStatus"
													sValue = .DomainRedirectionStatus
												Case "domainRedirectionHosts"
													sValue = .DomainRedirectionHosts
											End Select
										End If
									End With
								Finally
									If (oDomain IsNot Nothing) Then
										oDomain.Dispose()
									End If
								End Try
							End If
						End If


					Case "mailbox"
						If dicParams IsNot Nothing Then
							Dim sMailbox As String = ""
							Dim sPO As String = ""

							dicParams.TryGetValue("Postoffice", sPO)
							dicParams.TryGetValue("Mailbox", sMailbox)

							' Mailbox settings need both the "Postoffice" and "Mailbox"
							' parameters; if either is missing, nothing is read.
							If ((sPO <> "") And (sMailbox <> "")) Then
								' Certain settings requires being changed when deleting a mailbox.
								If Not String.IsNullOrEmpty(template) AndAlso ((template = "mailboxscope") Or (template = "mailboxtoggle")) Then
									If Not String.IsNullOrEmpty(valuesdependon) Then
										Dim sOverridesValue As String = ""
										Dim sDependentValueState As String = ""
										' valuesdependon holds one or two parameter keys. With
										' two, for example "a,b" where a = "2" and b = "1", the
										' override value comes from b ("1"). If a is anything
										' other than "2", a's own value is used.
										Dim sOverridesKey() As String = valuesdependon.Split(",")
										If (sOverridesKey.Length = 2) Then
											dicParams.TryGetValue(sOverridesKey(0), sDependentValueState)
											If sDependentValueState = "2" Then
												dicParams.TryGetValue(sOverridesKey(1), sOverridesValue)
											Else
												sOverridesValue = sDependentValueState
											End If
										Else
											dicParams.TryGetValue(sOverridesKey(0), sOverridesValue)
										End If
										' For scope controls, an override value of "2" means the
										' mailbox's own option applies, falling back to
										' DefaultValue when it is empty. Any other value, for
										' example "0", is returned as is and marks the control
										' Overridden.
										If template = "mailboxscope" Then
											If sOverridesValue = "2" Then
												sValue = SystemOption.GetSystemOption(SystemOptionScope.Mailbox, sPO & "/" & sMailbox, keyname, "", sHost)
												If String.IsNullOrEmpty(sValue) Then
													sValue = DefaultValue
												End If
											Else
												sValue = sOverridesValue
												ControlState = ControlEnabledState.Overridden
											End If
										Else
											' Toggle control.  Checks if the setting value has been override with a value of 0, for mailbox toggle as the valuesdependon.
											If String.IsNullOrEmpty(sOverridesValue) Or (sOverridesValue = "1") Then
												sValue = SystemOption.GetSystemOption(SystemOptionScope.Mailbox, sPO & "/" & sMailbox, keyname, "", sHost)
												If String.IsNullOrEmpty(sValue) Then sValue = DefaultValue
											Else
												sValue = "0"
												ControlState = ControlEnabledState.Overridden
											End If
										End If
									End If
								Else
									Select Case id
										' These ids come from the mailbox record rather than from
										' system options. Size is preset to -3 for size usage and
										' to -2 otherwise before GetMailbox runs.
										Case "mailboxStatus", "mailboxRedirectionStatus", "mailboxRedirectionAddress", "mailboxLimit", "mailboxSizeUsage"
											Dim oMailbox As New Mailbox
											Try
												With oMailbox
													.Host = sHost
													.Postoffice = sPO
													.MailboxName = sMailbox
													.Limit = -1
													.RedirectAddress = ""
													.RedirectStatus = -1
													If id = "mailboxSizeUsage" Then
														.Size = -3
													Else
														.Size = -2
													End If
													If (.GetMailbox) Then
														If id = "mailboxStatus" Then
															sValue = .Status
														ElseIf id = "mailboxLimit" Then
															sValue = .Limit
														ElseIf (id = "mailboxRedirectionStatus") Then
															sValue = .RedirectStatus
														ElseIf (id = "mailboxSizeUsage") Then
															sValue = .Size
														ElseIf (id = "mailboxRedirectionAddress") Then
															sValue = .RedirectAddress
														End If

													End If
												End With
											Finally
												If oMailbox IsNot Nothing Then oMailbox.Dispose()
											End Try
										Case "mailboxPublish"
											' get the user data
											Dim oMbox As New CylaTia.Mailbox()
											Try
												With oMbox
													.Host = sHost
													.Postoffice = sPO
													.MailboxName = sMailbox

													If oMbox.PublishedToDirectory Then
														sValue = "1"
													Else
														sValue = "0"
													End If
												End With
											Finally
												If oMbox IsNot Nothing Then oMbox.Dispose()
											End Try
										' Login details are fetched by the fully qualified login
										' id built from the mailbox and postoffice. The requested
										' field is copied only when GetLogin returns 1.
										Case "mailboxPassword", "mailboxRights", "mailboxLoginStatus"
											Dim oLogin As New Login
											Try
												With oLogin
													.Host = sHost
													.Account = sPO
													.LastAttempt = -1
													.LastSuccessfulLogin = -1
													.LoginAttempts = -1
													.Password = ""
													.Rights = ""
													.Status = -1
													.UserName = Mailbox.FullyQualifiedLoginID(sMailbox, sPO)
													lReturnValue = .GetLogin
													If lReturnValue = 1 Then
														If (id = "mailboxPassword") Then
															sValue = .Password
														ElseIf (id = "mailboxRights") Then
															sValue = .Rights
														ElseIf (id = "mailboxLoginStatus") Then
															sValue = .Status
														End If
													End If
												End With
											Finally
												If oLogin IsNot Nothing Then oLogin.Dispose()
											End Try

										Case "mailboxLastLogin"
											' get the user data
											Dim oLogin As New Login
											Try
												With oLogin
													Dim lReturn As Long = 0
													.Host = sHost
													.Account = sPO
													.Description = ""
													.Password = ""
													.Rights = ""
													.Status = -1
													.UserName = Mailbox.FullyQualifiedLoginID(sMailbox, sPO)

													' FindFirstLogin returning 1 yields
													' LastSuccessfulLogin; any other result reports 0.
													lReturn = .FindFirstLogin

													If lReturn = 1 Then
														sValue = .LastSuccessfulLogin
													Else
														sValue = 0
													End If

												End With
											Finally
												If oLogin IsNot Nothing Then oLogin.Dispose()
											End Try

										Case Else
											sValue = SystemOption.GetSystemOption(SystemOptionScope.Mailbox, sPO & "/" & sMailbox, keyname, "", sHost)
											' When a two-factor model other than "0" is stored,
											' the chosen address type is checked against the
											' configured types. If it is not found, the model is
											' reset to "0". Contains is a substring test on the
											' configured value string.
											If Not String.IsNullOrEmpty(sValue) AndAlso (id = "mailboxTwoFactorModel") AndAlso (sValue <> "0") Then
												Dim addresstype As Settings.Setting = Settings.GetControl("mailboxTwoFactorAddressType", Nothing)
												If Not addresstype Is Nothing Then
													addresstype.FetchControlValue(dicParams)
													Dim configuredsetting As Settings.Setting = Settings.GetControl("TwoFactorAddressTypesConfigured", Nothing)
													If Not configuredsetting Is Nothing Then
														configuredsetting.FetchControlValue(Nothing)
														If configuredsetting.value.Contains(addresstype.value) = False Then
															''' If 2FA method selected, but required 2FA address type not configured, then select "None"
															sValue = "0"
														End If
													End If
												End If
											End If
											' Applied after the two-factor check, so a reset "0"
											' is kept, while an empty stored value becomes
											' DefaultValue.
											If String.IsNullOrEmpty(sValue) Then
												sValue = DefaultValue
											End If
									End Select


								End If
							End If
						Else
							lReturnValue = 0
						End If
						' Control applies to all postoffices
					Case "SMTPAuthProtocolEnabler"
						' IIf returns an Object, which is converted to "1" or "0" on assignment.
						sValue = IIf(SMTPProtocol_Enabled(keyname), "1", "0")
					Case "SMTPLocalAuthSettingHandler"
						sValue = GetForceAuthenticationForLocalDelivery("")
					Case "pofooterstatus"
						Dim postoffice As String = ""
						If dicParams IsNot Nothing Then
							dicParams.TryGetValue("Postoffice", postoffice)
						End If

						' With no postoffice parameter the footer status stays empty rather than
						' "0".
						If Not String.IsNullOrEmpty(postoffice) Then
							sValue = IIf(Annotation.AnnotationIsEnabled(postoffice, "FOOTER.TXT"), "1", "0")
						End If
					Case "footer"
						Dim postoffice As String = ""
						If dicParams IsNot Nothing Then
							dicParams.TryGetValue("Postoffice", postoffice)
						End If

						Dim annotationname As String = "FOOTER"
						' When the text footer is disabled, both footer files are read under the
						' "_" prefix, so the HTML footer comes from "_FOOTER.HTM" instead of
						' "FOOTER.HTM".
						If Not Annotation.AnnotationIsEnabled(postoffice, annotationname & ".TXT") Then
							annotationname = "_" & annotationname
						End If
						If keyname = "Footer HTML" Then
							sValue = Annotation.GetAnnotation(postoffice, annotationname & ".HTM")
						ElseIf keyname = "Footer Text" Then
							sValue = Annotation.GetAnnotation(postoffice, annotationname & ".TXT")
						End If
					Case "unbound"
						If id = "filterCriteriaType" Then
							' The "unbound" branches index dicParams directly, so they require a
							' dictionary that contains "CriteriaId"; a missing key throws rather
							' than defaulting.
							Dim sCriteriaId As String = dicParams("CriteriaId")
							Dim postoffice As String = ""
							dicParams.TryGetValue("Postoffice", postoffice)
							' The criteria type is decided only by whether a script file exists at
							' the resolved path. The result is also written to the setting's value
							' field.
							Dim sScriptPath As String = Filter.GetScriptPath(sCriteriaId, postoffice, True)
							If System.IO.File.Exists(sScriptPath) Then
								sValue = "VBScript"
							Else
								sValue = "Standard"
							End If
							value = sValue
						ElseIf control = "script" Then
							Dim sCriteriaId As String = dicParams("CriteriaId")
							Dim postoffice As String = ""
							dicParams.TryGetValue("Postoffice", postoffice)
							' The script text replaces value only when both the criteria id and
							' the loaded script are non-empty, so an empty script leaves the
							' previous value in place.
							If Not String.IsNullOrEmpty(sCriteriaId) Then
								Dim sScript As String = Filter.LoadScript(sCriteriaId, postoffice)
								If Not String.IsNullOrEmpty(sScript) Then
									value = sScript
									sValue = value
								End If

							End If
						End If
				End Select

				' The long path conversion runs after every source, so path controls come back in
				' long form whatever branch produced them.
				If control = "path" Then
					sValue = ToLongPathName(sValue)
				End If

				Return sValue

			End Function

		End Class

		''' <summary>
		''' A plain name/value pair. The parameterless constructor leaves both fields Nothing, and
		''' the second constructor sets them together.
		''' </summary>
		Public Class SettingSource
			Public Name As String
			Public Value As String

			Public Sub New()

			End Sub

			Public Sub New(ByVal sName As String, ByVal sValue As String)
				Name = sName
				Value = sValue
			End Sub

		End Class

		''' <summary>
		''' The two output forms, HTML and plain text, numbered 0 and 1.
		''' </summary>
		Public Enum OutputFormat
			HTML = 0
			Text = 1
		End Enum

	End Class

End Namespace
