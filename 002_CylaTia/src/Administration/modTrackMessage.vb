Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Administration

''' <summary>
''' Helpers that build log file names from connector codes and dates and scan those logs line by
''' line for message IDs.
''' </summary>
Public Module modTrackMessage
	Public Function ConvertYYMMDDToDate(ByVal sDate As String) As DateTime

		On Error Resume Next
		Dim iDay As Short
		Dim iMonth As Short
		Dim iYear As Short
		' Two-digit years are read as 2000 plus the value, e.g. "240315" gives 15 March 2024.
		iYear = CShort(2000 + CInt(Mid(sDate, 1, 2)))
		iMonth = CShort(CInt(Mid(sDate, 3, 2)))
		iDay = CShort(CInt(Mid(sDate, 5, 2)))

		ConvertYYMMDDToDate = DateSerial(iYear, iMonth, iDay)

	End Function

	Public Function GetDateFromFileName(ByRef FileName As String) As DateTime
		Dim s As String
		'gets date from file name

		s = GetDDMMYYFromActivityFileName(FileName)
		GetDateFromFileName = ConvertYYMMDDToDate(s)

	End Function

	Public Function LeadingZeros(ByRef ExpectedLen As Short, ByRef ActualLen As Short) As String

		On Error Resume Next

		' Example: ExpectedLen 2 and ActualLen 1 give "0"; equal lengths give "". If ActualLen is
		' larger, StrDup rejects the negative count and the error is swallowed. The result is then
		' empty and the value is used unpadded.
		LeadingZeros = StrDup(ExpectedLen - ActualLen, "0")

	End Function

	Public Function GetDDMMYYFromActivityFileName(ByRef FileName As String) As String
		Dim DDMMYY As String = String.Empty

		' Takes the third dash-separated part up to the first dot, e.g. "SMTP-Activity-240315.log"
		' gives "240315". Returns "" when the name does not match.
		Dim rgx As Match = Regex.Match(FileName, "[^-]*-[^-]*-([^.]+).")
		If (rgx.Success) Then
			DDMMYY = rgx.Groups(1).Value
		End If

		Return DDMMYY
	End Function
	Public Function GetFilenameFromDate(ByVal ConnectorName As String, ByVal LogType As String, ByVal LogDate As Date) As String
		Dim sDay As String
		Dim sMonth As String
		Dim sYear As String

		Dim iLen As Short
		Dim lenExpected As Short

		lenExpected = 2

		' Each part is padded to two digits, e.g. 5 March 2024 gives "240305" and the name
		' "SMTP-Activity-240305.log".
		iLen = Len(CStr(Year(LogDate) - 2000))
		sYear = LeadingZeros(lenExpected, iLen) & CStr(Year(LogDate) - 2000)

		lenExpected = 2
		iLen = Len(CStr(Month(LogDate)))
		sMonth = LeadingZeros(lenExpected, iLen) & CStr(Month(LogDate))

		lenExpected = 2 ' need two characters for day       
		iLen = Len(CStr(Day(LogDate)))
		sDay = LeadingZeros(lenExpected, iLen) & CStr(Day(LogDate))


		' SF logs are written under the "POC" prefix. This comparison is case-sensitive, unlike
		' the one in GetLogPrefixFromConnectorCode.
		If ConnectorName = "SF" Then
			GetFilenameFromDate = "POC-" & LogType & "-" & sYear & sMonth & sDay & ".log"
		Else
			GetFilenameFromDate = ConnectorName & "-" & LogType & "-" & sYear & sMonth & sDay & ".log"

		End If

	End Function


	Public Function GetSMTPOutboundTransactionSMTPLog(ByVal StartDate As DateTime, ByVal SourceMessageID As String, ByRef sresults As String) As Integer

		'
		' search through smtp logs and pick up start of connection for target message id
		'
		Dim sLine As String
		Dim sFilename As String = GetLoggingDirectory("SMTP", "Activity") & "\" & GetFilenameFromDate("SMTP", "Activity", StartDate)
		Try
			' FileShare.ReadWrite lets the log be read while the service still has it open for
			' writing.
			Using oFS As New System.IO.StreamReader(System.IO.File.Open(sFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
				While Not oFS.EndOfStream
					sLine = oFS.ReadLine()
					' Plain substring match: any line containing the ID anywhere is collected.
					If InStr(1, sLine, SourceMessageID) <> 0 Then
						sresults = sresults & sLine & vbCrLf
					End If
				End While
			End Using
		Catch ex As Exception
			GetSMTPOutboundTransactionSMTPLog = 0
		End Try

		' The result depends only on whether sresults is non-empty, including any text it held on
		' entry. Callers clear it before each call. An open failure also falls through to this
		' test.
		If Len(sresults) > 0 Then
			GetSMTPOutboundTransactionSMTPLog = 1

		Else
			GetSMTPOutboundTransactionSMTPLog = 0
		End If

	End Function

	''' <summary>
	''' Return a string that specifies the location of all messages in the queue.
	''' </summary>
	Public Function GetConnectorQueueDirectory(ByVal ConnectorName As String, ByVal QueueName As String) As String

		GetConnectorQueueDirectory = GetQueueDirectory() & "\" & ConnectorName & "\" & QueueName

	End Function

	''' <summary>
	''' One route step parsed from an MTA or SMTP log line. All fields hold text as read from the
	''' log.
	''' </summary>
	Public Structure MERoute
		Dim MessageID As String 'id of recipient message, or outbound message delivered to
		Dim ConnectorCode As String
		Dim MessageDate As String
		Dim RouteData As String
		Dim TargetDomain As String
		Dim EventDate As String
	End Structure

	''' <summary>
	''' Return the number of ME Routes in the table.
	''' </summary>
	''' <param name="MERoutes"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetNumRoutes(ByRef MERoutes() As MERoute) As Integer
		Dim iUbound As Integer
		GetNumRoutes = 0

		On Error Resume Next
		' UBound raises an error on an array that was never dimensioned. The error is swallowed
		' and the count stays 0.
		iUbound = UBound(MERoutes)

		If Err.Number = 0 Then
			' initialised array
			GetNumRoutes = iUbound + 1
		End If
		On Error Resume Next
	End Function


	''' <summary>
	''' Using the SourceMessageID and SourceConnector will return a list of MERoute.
	''' If the MTA could not process the message due to download in progress etc, then only the
	''' inbound will be displayed
	''' If the message was processed and saved to destination connector queue but not downloaded/delivered
	''' The appropriate downloader entry will be "ERROR"
	''' </summary>
	''' <param name="StartDate"></param>
	''' <param name="SourceMessageID"></param>
	''' <param name="MERoutes"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetRouteInformationFromSMTPLogs(ByVal StartDate As DateTime, ByVal SourceMessageID As String, ByRef MERoutes() As MERoute)

		'
		' search through smtp logs and pick up start of connection for target message id
		'
		Dim sLine As String
		Dim sFilename As String
		Dim iFile As Integer
		Dim iNumEntries As Integer

		sFilename = GetLoggingDirectory("SMTP", "Debug") & "\" & GetFilenameFromDate("SMTP", "Debug", StartDate)

		iFile = FreeFile()

		On Error Resume Next

		FileOpen(iFile, sFilename, OpenMode.Input)

		If Err.Number <> 0 Then
			GetRouteInformationFromSMTPLogs = 0
			Exit Function
		End If

		While Not EOF(iFile)
			sLine = LineInput(iFile)
			' The ID is matched inside brackets so that a longer ID containing it does not match.
			If InStr(1, sLine, "[" & SourceMessageID & "]") <> 0 Then
				If InStr(1, sLine, "ME-I0018:") <> 0 Then
					' get the target message name
					Dim rgx As Match

					iNumEntries = iNumEntries + 1

					' Entries are written from index 0 upward, whatever MERoutes held on entry.
					ReDim Preserve MERoutes(iNumEntries - 1)

					rgx = Regex.Match(sLine, "requeued as \[([^]]+)]")
					If rgx.Success Then
						MERoutes(iNumEntries - 1).MessageID = rgx.Groups(1).Value
					End If

					rgx = Regex.Match(sLine, "target domain \[([^]]+)]")
					If rgx.Success Then
						MERoutes(iNumEntries - 1).TargetDomain = rgx.Groups(1).Value
					End If

					' The result is 1 only when at least one ME-I0018 line for the ID was found,
					' and 0 when the file cannot be opened.
					GetRouteInformationFromSMTPLogs = 1
				End If
			End If
		End While

		FileClose(iFile)

	End Function

	''' <summary>
	''' Get the Source Message ID, given a target message ID.
	''' </summary>
	''' <param name="StartDate"></param>
	''' <param name="SourceMessageID"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetSourceMsgIDFromSMTPLogs(ByVal StartDate As DateTime, ByVal SourceMessageID As String) As String

		'
		' search through smtp logs and pick up start of connection for target message id
		'
		Dim sLine As String
		Dim sFilename As String
		Dim lStartPos As Integer
		Dim lEndPos As Integer
		Dim iFile As Integer

		sFilename = GetLoggingDirectory("SMTP", "Debug") & "\" & GetFilenameFromDate("SMTP", "Debug", StartDate)

		iFile = FreeFile()

		On Error Resume Next

		FileOpen(iFile, sFilename, OpenMode.Input)

		If Err.Number <> 0 Then
			GetSourceMsgIDFromSMTPLogs = ""
			Exit Function

		End If

		While Not EOF(iFile)
			sLine = LineInput(iFile)
			' Example: a line "... ME-I0018: [P1] ... requeued as [C1] ..." yields "P1" when C1 is
			' the ID passed in. Only the first matching line is used.
			If InStr(1, sLine, ("requeued as [" & SourceMessageID & "]")) <> 0 Then
				lStartPos = InStr(1, sLine, "ME-I0018: [")
				' The marker must not be at the very start of the line. The search for "]" starts
				' one character past the bracket, so the parent ID needs at least one character.
				If lStartPos > 1 Then
					lStartPos = lStartPos + Len("ME-I0018: [")
					lEndPos = InStr(lStartPos + 1, sLine, "]")
					If lEndPos > 1 Then
						GetSourceMsgIDFromSMTPLogs = Mid(sLine, lStartPos, lEndPos - lStartPos)
						Exit While
					End If
				End If
			End If

		End While

		FileClose(iFile)

	End Function

	Public Function GetDebugInformationFromSMTPLogs(ByVal StartDate As DateTime, ByVal SourceMessageID As String, ByRef sresults As String)

		'
		' search through smtp logs and pick up start of connection for target message id
		'
		Dim sLine As String
		Dim sFilename As String
		Dim iFile As Integer

		sFilename = GetLoggingDirectory("SMTP", "Debug") & "\" & GetFilenameFromDate("SMTP", "Debug", StartDate)

		iFile = FreeFile()

		On Error Resume Next

		FileOpen(iFile, sFilename, OpenMode.Input)

		If Err.Number <> 0 Then
			GetDebugInformationFromSMTPLogs = 0
			Exit Function

		End If

		While Not EOF(iFile)
			sLine = LineInput(iFile)
			If InStr(1, sLine, SourceMessageID) <> 0 Then
				sresults = sresults & sLine & vbCrLf
				GetDebugInformationFromSMTPLogs = 1

			End If

		End While

		FileClose(iFile)

	End Function


	''' <summary>
	''' Rather than hard-coding in the registry location of each module, this scheme meant that
	''' adding the exact location of any new modules is now avoided and the code merrely
	''' searches for the string in the appropriately named location.
	''' </summary>
	Public Function GetModuleRegistryRoot(ByVal sModule As String) As String

		' Matching is on the upper-cased name, but the name is appended to the path as passed.
		Select Case sModule.ToUpper
			Case "MTA"
				GetModuleRegistryRoot = "SOFTWARE\CylaTia\CylaTia\Agents\MTA"
			Case "MTAFILTER", "MEAVGEN"
				GetModuleRegistryRoot = "SOFTWARE\CylaTia\CylaTia\Agents\MTA\Filters\MTAFILTER"
			Case "IMAP", "POP", "HTTPMAIL", "HTTP", "HTTP(IIS)"
				GetModuleRegistryRoot = "SOFTWARE\CylaTia\CylaTia\Services\" & sModule
			Case Else
				GetModuleRegistryRoot = "SOFTWARE\CylaTia\CylaTia\Connectors\" & sModule
		End Select

	End Function


	''' <summary>
	''' Some files like activity logs use a 3-char connector prefix.
	''' </summary>
	Public Function GetLogPrefixFromConnectorCode(ByVal sConnector As String) As String
		If UCase(sConnector) = "SF" Then
			GetLogPrefixFromConnectorCode = "POC"
		Else
			GetLogPrefixFromConnectorCode = sConnector
		End If
	End Function

	''' <summary>
	''' Create the Availible dates from the logs
	''' </summary>
	''' <param name="sConnector"></param>
	''' <returns></returns>
	Public Function GetAvailableDates(ByRef sConnector As String) As List(Of String)
		Dim listDates As New List(Of String)

		Dim sPattern As String

		Try
			Dim di As New IO.DirectoryInfo(GetLoggingDirectory(sConnector, "Activity"))
			sPattern = GetLogPrefixFromConnectorCode(sConnector) & "-Activity-" & "*.log"

			For Each foundFilename As IO.FileInfo In di.GetFiles(sPattern)
				' Only names ending in six digits before ".log" are listed. Any error, such as a
				' missing directory, ends the scan and returns the dates gathered so far.
				Dim rgxDDMMYY As Match = Regex.Match(foundFilename.Name, "-([0-9]{6})\.log$", RegexOptions.IgnoreCase)
				If (rgxDDMMYY.Success) Then
					listDates.Add(rgxDDMMYY.Groups(1).Value)
				End If
			Next
		Catch ex As Exception

		End Try

		Return listDates

	End Function

	''' <summary>
	''' Search the activity logs to acquire all messages with a particular sender/recipient. This allows us
	''' to select the message source from the arrival logs (or the exit point of the source message)
	''' </summary>
	''' <param name="sConnectorCode"></param>
	''' <param name="StartDate"></param>
	''' <param name="Sender"></param>
	''' <param name="Recipient"></param>
	''' <param name="BacktraceMessage">
	''' Used to indicate that a backward copy from outbound messages is required. Default false.
	''' </param>
	''' <returns>
	''' A List of message IDs matching the parameters, their type (OUT or IN), the current date/time, addressing information.
	''' </returns>
	''' <remarks></remarks>
	Public Function LocateOrigin(ByVal sConnectorCode As String, ByVal StartDate As Date, ByVal Sender As String, ByVal Recipient As String, Optional ByVal BacktraceMessage As Boolean = False) As List(Of TrackMessageResult)
		Dim Filename As String = GetLoggingDirectory(sConnectorCode, "Activity") & "\" & GetFilenameFromDate(sConnectorCode, "Activity", StartDate)
		Dim l1 As String 'line from log
		Dim sa() As String 'line in arrays
		Dim iSourceConnector As Integer
		Dim bSearchRecipient As Boolean
		Dim bSearchSender As Boolean
		Dim search_dest As String

		' LS and unknown connector codes match no Case below, so they always return an empty list.
		Select Case UCase(sConnectorCode)
			Case "SMTP"
				iSourceConnector = 1
			Case "SF"
				iSourceConnector = 2
			Case "LS"
				iSourceConnector = 3
			Case Else
		End Select

		search_dest = "SMTP-IN"

		If BacktraceMessage Then
			search_dest = "SMTP-OU"
		End If

		bSearchSender = Len(Sender) > 0
		bSearchRecipient = Len(Recipient) > 0
		Dim TAB As String = Chr(9)
		Dim result As New List(Of TrackMessageResult)

		Try
			Using returnfile As New IO.StreamReader(System.IO.File.Open(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
				Dim temp As TrackMessageResult
				While Not returnfile.EndOfStream
					l1 = returnfile.ReadLine

					' A line that is too short for the indexes used throws here; the error is
					' swallowed and the line is skipped.
					Try
						temp = Nothing
						' Activity lines are tab-separated: sa(1) is the direction tag, sa(5) the
						' SMTP command (MAIL or RCPT) and sa(6) its argument. sa(0), sa(2) and
						' sa(4) feed the result.
						sa = Split(l1, TAB)

						Select Case iSourceConnector
							Case 1
								If UBound(sa) > 0 Then
									If sa(1) = search_dest Then
										If bSearchSender Then
											If sa(5) = "MAIL" Then
												' Case-insensitive substring match, so a partial
												' address also matches. Each matching MAIL or RCPT
												' line adds its own result, so one message can
												' appear more than once.
												If InStr(1, sa(6), Sender, CompareMethod.Text) > 0 Then
													temp = New TrackMessageResult(sa(0), sa(2), sa(4) & " " & sa(6))
												End If
											End If
										End If

										If bSearchRecipient Then
											If sa(5) = "RCPT" Then
												If InStr(1, sa(6), Recipient, CompareMethod.Text) > 0 Then
													temp = New TrackMessageResult(sa(0), sa(2), sa(4) & " " & sa(6))
												End If
											End If
										End If
									End If
								End If
							Case 2
								If UBound(sa) > 0 Then
									' The SF case always looks for inbound lines; BacktraceMessage
									' has no effect here.
									If sa(1) = "SMTP-IN" Then
										If bSearchSender Then
											If sa(5) = "MAIL" Then
												If InStr(1, sa(6), Sender, CompareMethod.Text) > 0 Then
													temp = New TrackMessageResult(sa(0), sa(2), sa(4) & " " & sa(6))
												End If
											End If
										End If

										If bSearchRecipient Then
											If sa(5) = "RCPT" Then
												If InStr(1, sa(6), Recipient, CompareMethod.Text) > 0 Then
													temp = New TrackMessageResult(sa(0), sa(2), sa(4) & " " & sa(6))
												End If
											End If
										End If
									End If
								End If
							Case 3
							Case Else
						End Select
						If temp IsNot Nothing Then
							result.Add(temp)
						End If
					Catch ex As Exception

					End Try
				End While
			End Using
		Catch ex As Exception
			' If the file cannot be opened or reading fails, results already collected are dropped
			' and an empty list is returned.
			result.Clear()
		End Try
		Return result
	End Function

	Public Function GetTransaction(ByVal StartDate As DateTime, ByVal SelectedMessage As String) As String
		Dim sCmdResults As String = ""

		If GetSMTPOutboundTransactionSMTPLog(StartDate, SelectedMessage, sCmdResults) = 1 Then
			Dim sb As StringBuilder = New StringBuilder
			sCmdResults = "Status: SMTP transaction details for Message ID [" & SelectedMessage & "] follow below: " + vbCrLf + vbCrLf + sCmdResults + vbCrLf

		End If

		Return sCmdResults

	End Function

	Public Function GetMessageTrace(ByVal StartDate As DateTime, ByVal SelectedMessage As String, ByVal Backtrace As Boolean, ByVal Trace As StringBuilder, ByRef ShowTraceOutput As Boolean) As Integer

		ShowTraceOutput = False
		GetMessageTrace = SearchConnectorQueueByMessageID(Trace, "SMTP", StartDate, SelectedMessage, Backtrace)

		' 3 means the message never passed through the MTA queues, so the SMTP transaction lines
		' are the only evidence left to show.
		If GetMessageTrace = 3 Then
			Trace.Append(vbCrLf + "Important: Message ID [" & SelectedMessage & "] has not been routed through CylaTia queues. Check the log details for the reason. If in a cluster you will need to check each cluster server log files." + vbCrLf + vbCrLf)
			' attempt to do smtp transaction log entry
			Dim s As String = String.Empty
			If GetSMTPOutboundTransactionSMTPLog(StartDate, SelectedMessage, s) = 1 Then
				Trace.Append("Status: SMTP Inbound transaction details for Message ID [" & SelectedMessage & "] follow below: " + vbCrLf)
				Trace.Append(s + vbCrLf)
				ShowTraceOutput = True


			End If
		Else
			' Output is shown for codes 1 and 2; 0 shows nothing.
			ShowTraceOutput = (GetMessageTrace <> 0)
		End If

	End Function

	''' <summary>
	''' Starting with a given Connector Code and MsgID, backtrace to the ultimate source or
	''' trace forward through the MTA routing to locate all splits.
	''' Relevant info will be added to the TraceOutput stringbuilder.
	''' </summary>
	''' <param name="ConnectorCode">Connector at which to begin the search.</param>
	''' <param name="SMTPTransactionDate">Date on which to conduct the search.</param>
	''' <param name="TargetMsgID">OriginalMsgID from which to search.</param>
	''' <param name="TraceOutput">SearchResults (output paramater.)(Also used to carry through search to subsequent steps.)</param>
	''' <param name="bBacktrace">Whether to backtrace as opposed to trace forward.</param>
	''' <returns>
	''' 0=inconclusive, files must be rotated/too old for this mechanism to be used
	''' 1=reached the end of the trail, message ID has been found 
	''' 2=message is waiting to be routed
	''' 3=message was not delivered through mta, NO queue entries, no SMTP debug for the message-id.
	''' </returns>
	''' <remarks></remarks>
	Private Function SearchConnectorQueueByMessageID(ByVal TraceOutput As Text.StringBuilder, ByVal ConnectorCode As String, ByVal SMTPTransactionDate As DateTime, ByVal TargetMsgID As String, Optional ByVal bBacktrace As Boolean = False) As Integer
		Dim MERoutes() As MERoute
		Dim iNumRoutes As Integer
		Dim i As Integer
		Dim iLogEntryCode As Integer
		Dim t As Integer

		Dim l_Code As Integer
		Dim FirstPassMessageID As String
		Dim OriginalMsgID As String
		Dim TargetMessageID As String
		Dim LogEntries As String
		Dim Filename As String

		' When backtracing from SMTP, the given ID is a split child, and the MTA route lines name
		' its parent. So the parent ID is taken from the ME-I0018 requeue line and traced instead.
		' A Nothing result from that lookup compares equal to "" and ends the trace with 0.
		If UCase(ConnectorCode) = "SMTP" And bBacktrace = True Then
			OriginalMsgID = modTrackMessage.GetSourceMsgIDFromSMTPLogs(SMTPTransactionDate, TargetMsgID)
			TraceOutput.Append("Trace: Tracing message with Message ID [" & TargetMsgID & "] from the " & ConnectorCode & " Outbound Queue" + vbCrLf + vbCrLf)

			TraceOutput.Append("Trace: Message ID [" & TargetMsgID & "] was split from parent Message ID [" & OriginalMsgID & "] at the " & ConnectorCode & " Outbound Queue" + vbCrLf + vbCrLf)

			If OriginalMsgID = "" Then
				SearchConnectorQueueByMessageID = 0
				Exit Function
			End If

		Else
			OriginalMsgID = TargetMsgID
		End If

		TargetMessageID = ""
		FirstPassMessageID = ""
		If bBacktrace Then
			TraceOutput.Append("Trace: Tracing message with Message ID [" & OriginalMsgID & "] from the " & ConnectorCode & " Outbound Queue" + vbCrLf + vbCrLf)
		Else
			TraceOutput.Append("Trace: Tracing message with Message ID [" & OriginalMsgID & "] from the " & ConnectorCode & " Inbound Queue" + vbCrLf + vbCrLf)
		End If

		' GetRouteInformationFromMTALogs appends after any entries already in the array, so the
		' array must start empty for iNumRoutes to count only this message's routes.
		Erase MERoutes
		iLogEntryCode = GetRouteInformationFromMTALogs(SMTPTransactionDate, ConnectorCode, OriginalMsgID, MERoutes, bBacktrace)
		LogEntries = ""
		If iLogEntryCode = 1 Then

			iNumRoutes = GetNumRoutes(MERoutes)
			If bBacktrace Then
				TraceOutput.Append("Status: Message ID [" & OriginalMsgID & "] was routed by the MTA to the " & ConnectorCode & " Outbound Queue from " & iNumRoutes & " Originating queue(s)" + vbCrLf + vbCrLf)
			Else
				TraceOutput.Append("Status: Message ID [" & OriginalMsgID & "] was routed by the MTA from the " & ConnectorCode & " Inbound Queue to " & iNumRoutes & " destination queue(s)" + vbCrLf + vbCrLf)
			End If

			' l_Code ends with the value set by the last SMTP, SF or LS route processed. An LS
			' route with no log entry sets it back to 0 even after earlier routes set 1. Routes
			' with any other connector code leave it unchanged, so if only such routes exist the
			' result stays 0.
			For i = 0 To (iNumRoutes - 1)
				If bBacktrace Then
					TraceOutput.Append(MERoutes(i).EventDate & " Queue Route: Message ID [" & OriginalMsgID & "] was routed by the MTA to the " & ConnectorCode & " Outbound Queue from the " & GetConnectorFriendlyName(MERoutes(i).ConnectorCode) & " Inbound Queue with an originating Message ID of [" & MERoutes(i).MessageID & "]" + vbCrLf + vbCrLf)
				Else
					TraceOutput.Append(MERoutes(i).EventDate & " Queue Route: Message ID [" & OriginalMsgID & "] was routed by the MTA from the " & ConnectorCode & " Inbound Queue to the " & GetConnectorFriendlyName(MERoutes(i).ConnectorCode) & " Outbound Queue with a Message ID of [" & MERoutes(i).MessageID & "]" + vbCrLf + vbCrLf)
				End If

				If MERoutes(i).ConnectorCode = "SMTP" Then
					FirstPassMessageID = MERoutes(i).MessageID
					Dim FirstPassMERoutes() As MERoute = Nothing
					iLogEntryCode = GetRouteInformationFromSMTPLogs(SMTPTransactionDate, FirstPassMessageID, FirstPassMERoutes)

					If iLogEntryCode = 1 Then

						Dim iFirstPassNumRoutes As Integer = GetNumRoutes(FirstPassMERoutes)

						TraceOutput.Append("Fork/Split: Message ID [" & FirstPassMessageID & "] requeued/split into " & iFirstPassNumRoutes & " messages for delivery to target domains." + vbCrLf)
						For t = 0 To (iFirstPassNumRoutes - 1)
							TraceOutput.Append(FirstPassMERoutes(t).EventDate & " Queued: Message ID [" & FirstPassMessageID & "] queued for delivery to the domain [" & FirstPassMERoutes(t).TargetDomain & "] at the " & ConnectorCode & " Outbound Queue with a new Message ID of [" & FirstPassMERoutes(t).MessageID & "]" + vbCrLf + vbCrLf)

							' LogEntries is cleared for each target because
							' GetSMTPOutboundTransactionSMTPLog appends to it and reports 1
							' whenever it is non-empty.
							LogEntries = ""
							If GetSMTPOutboundTransactionSMTPLog(SMTPTransactionDate, FirstPassMERoutes(t).MessageID, LogEntries) = 1 Then
								TraceOutput.Append("Status: SMTP Outbound Delivery details for Message ID [" & FirstPassMERoutes(t).MessageID & "] to domain [" & FirstPassMERoutes(t).TargetDomain & "] follow below: " + vbCrLf)
								TraceOutput.Append(LogEntries + vbCrLf)
							End If
						Next
					End If

					l_Code = 1

				End If

				' An SF route counts as the end of the trail (1) whether or not the postoffice log
				' mentions the message.
				If MERoutes(i).ConnectorCode = "SF" Then
					FirstPassMessageID = MERoutes(i).MessageID
					LogEntries = ""
					iLogEntryCode = GetRouteInformationFromSFLogs(SMTPTransactionDate, FirstPassMessageID, TargetMessageID, LogEntries)
					If iLogEntryCode = 1 Then
						TraceOutput.Append(LogEntries + vbCrLf)
						l_Code = 1
					Else
						If bBacktrace Then
							TraceOutput.Append(FirstPassMessageID & " seems to have been generated at the postoffice connector inbound queue. The message was most likely sent by WebMail, HTTPMail or it is a system generated message initiated by the postoffice connector." + vbCrLf)
						Else
							TraceOutput.Append(FirstPassMessageID & " seems to have been delivered to the postoffice connector, but there was no log entry on " & SMTPTransactionDate.ToString("d") & " to indicate that it was delivered to any mailbox." + vbCrLf)
						End If
						' message delivered to postoffice connector
						l_Code = 1
					End If
				End If

				If MERoutes(i).ConnectorCode = "LS" Then
					FirstPassMessageID = MERoutes(i).MessageID
					LogEntries = ""
					iLogEntryCode = GetRouteInformationFromLSLogs(SMTPTransactionDate, FirstPassMessageID, TargetMessageID, LogEntries)
					If iLogEntryCode = 1 Then
						TraceOutput.Append(LogEntries + vbCrLf)
						l_Code = 1
					Else
						l_Code = 0
					End If
				End If


			Next

		Else
			' checking for [TargetMessage] in the inbound queue

			If Dir(GetConnectorQueueDirectory("SMTP", "Inbound") & "\" & OriginalMsgID) <> "" Then
				TraceOutput.Append("Result: [" & OriginalMsgID & "] is waiting in the " & ConnectorCode & " inbound message queue to be routed by the MTA Service. This most likely means that the MTA service has not had sufficient time to route the message." + vbCrLf)
				l_Code = 2
			Else
				Dim SingleLogString As String

				Filename = GetLoggingDirectory("MTA", "Debug") & "\" & GetFilenameFromDate("MTA", "Debug", SMTPTransactionDate)
				SingleLogString = GetLogMatches(Filename, OriginalMsgID)
				' 2 situations - no entries at all for this basic message id - or no introductory
				If SingleLogString.Length = 0 Then
					TraceOutput.Append("Result: [" & OriginalMsgID & "] was not routed from the " & ConnectorCode & " inbound message queue by the local MTA Service. " + vbCrLf)
					Filename = GetLoggingDirectory("SMTP", "Debug") & "\" & GetFilenameFromDate("SMTP", "Debug", SMTPTransactionDate)
					SingleLogString = GetLogMatches(Filename, OriginalMsgID)
					TraceOutput.Append("SMTP Debug log matches:" + vbCrLf)
					TraceOutput.Append(SingleLogString)
				Else
					TraceOutput.Append("Result: [" & OriginalMsgID & "] was not routed from the " & ConnectorCode & " inbound message queue by the local MTA Service. " + "Below are relevant log details:" + vbCrLf + vbCrLf)
					TraceOutput.Append("MTA Debug log matches:" + vbCrLf)
					TraceOutput.Append(SingleLogString)
				End If

				' GetLogMatches returns an error line when a file cannot be opened, so an
				' unreadable filter or virus report still passes the Length > 0 test and its error
				' text is appended.
				Filename = GetLoggingDirectory("MTAFILTER", "Report") & "\" & GetFilenameFromDate("MTAFILTER", "Report", SMTPTransactionDate)
				SingleLogString = GetLogMatches(Filename, OriginalMsgID)
				If SingleLogString.Length > 0 Then
					TraceOutput.Append(vbCrLf + vbCrLf)
					TraceOutput.Append("Filter log matches:" + vbCrLf)
					TraceOutput.Append(SingleLogString)
				End If

				Filename = GetLoggingDirectory("MEAVGEN", "Report") & "\" & GetFilenameFromDate("MEAVGEN", "Report", SMTPTransactionDate)
				SingleLogString = GetLogMatches(Filename, OriginalMsgID)
				If SingleLogString.Length > 0 Then
					TraceOutput.Append(vbCrLf + vbCrLf)
					TraceOutput.Append("Virus filter log matches:" + vbCrLf)
					TraceOutput.Append(SingleLogString)
				End If

				l_Code = 3
			End If

		End If

		SearchConnectorQueueByMessageID = l_Code
	End Function

	''' <summary>
	''' Get information from logs for the ME routes selected on the MTA.
	''' Must also deal with the possiblity of message splits.
	''' </summary>
	''' <param name="StartDate"></param>
	''' <param name="SourceConnector"></param>
	''' <param name="SourceMessageID">Actually the TargetMessageID. Expects SMTP Transaction Date to operate.</param>
	''' <param name="MERoutes"></param>
	''' <param name="bBacktrace"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetRouteInformationFromMTALogs(ByVal StartDate As DateTime, ByVal SourceConnector As String, ByVal SourceMessageID As String, ByRef MERoutes() As MERoute, Optional ByVal bBacktrace As Boolean = False) As Integer
		'
		' search through smtp logs and pick up start of connection for target message id
		'
		Dim sLine As String
		Dim sFilename As String

		Dim iNumEntries As Integer
		GetRouteInformationFromMTALogs = 0

		iNumEntries = GetNumRoutes(MERoutes)

		sFilename = GetLoggingDirectory("MTA", "Debug") & "\" & GetFilenameFromDate("MTA", "Debug", StartDate)

		Try
			Using iFile As New IO.StreamReader(System.IO.File.Open(sFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))

				While Not iFile.EndOfStream
					sLine = iFile.ReadLine()
					' An index error from a line with too few fields is swallowed and reading goes
					' on with the next line.
					Try
						' The ID is matched as a plain substring, without brackets.
						If InStr(1, sLine, SourceMessageID) <> 0 Then
							If InStr(1, sLine, "ME-MTA-ROUTE") <> 0 Then
								' parse out the rest of the fields

								Dim sa() As String
								Dim sb() As String
								' Fields are space-separated: sa(0) is the date and sa(1) starts
								' with the time, followed by a tab. Backtrace reads the source
								' side (ID in sa(2), connector in sa(4)); forward trace reads the
								' destination side (connector in sa(8), ID in sa(11)). Brackets
								' are stripped from both.
								sa = Split(sLine, " ")

								' Entries are appended after those already in MERoutes, and the
								' function returns 1 whenever the array ends non-empty.
								iNumEntries = iNumEntries + 1
								ReDim Preserve MERoutes(iNumEntries - 1)

								' get the target message name
								sb = Split(sa(1), vbTab)

								MERoutes(iNumEntries - 1).EventDate = sa(0) & " " & sb(0)
								If bBacktrace Then
									' use the message id and the source connector id
									MERoutes(iNumEntries - 1).ConnectorCode = Replace(Replace(sa(4), "[", ""), "]", "")
									MERoutes(iNumEntries - 1).MessageID = Replace(Replace(sa(2), "[", ""), "]", "")
								Else
									MERoutes(iNumEntries - 1).ConnectorCode = Replace(Replace(sa(8), "[", ""), "]", "")
									MERoutes(iNumEntries - 1).MessageID = Replace(Replace(sa(11), "[", ""), "]", "")
								End If
							End If
						End If
					Catch ex As Exception

					End Try
				End While
			End Using
			If iNumEntries >= 1 Then
				GetRouteInformationFromMTALogs = 1
			End If
		Catch ex As Exception
			GetRouteInformationFromMTALogs = 0
		End Try

	End Function

	''' <summary>
	''' Rather than basing the subsequent traces on the "Connector Codes" there may also be a need to use the
	''' "Connector Friendly Name" for the various parts of the log file. The "Connector Code" is needed for
	''' a lot of the underlying functions to work correctly.
	'''
	''' - LS = List Server Connector
	''' - SF = Postoffice Connector
	''' </summary>
	Private Function GetConnectorFriendlyName(ByVal ConnectorCode As String) As String
		Select Case ConnectorCode
			Case "SMTP"
				GetConnectorFriendlyName = "SMTP Connector (SMTP)"
			Case "SF"
				GetConnectorFriendlyName = "Postoffice Connector (SF)"
			Case "LS"
				GetConnectorFriendlyName = "List Server Connector (LS)"
			Case "POP"
				GetConnectorFriendlyName = "POP Retrieval Connector (POP)"
			Case Else
				' Unknown codes give "", which leaves a blank connector name in the trace text.
				GetConnectorFriendlyName = ""
		End Select
	End Function

	''' <summary>
	''' Get information from postoffice connector logs for the ME routes selected on the MTA. This gets called based
	''' on the route log in mta debug me-mta-route entries
	''' </summary>
	''' <param name="StartDate"></param>
	''' <param name="SourceMessageID"></param>
	''' <param name="TargetMessageID"></param>
	''' <param name="sresults"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetRouteInformationFromSFLogs(ByVal StartDate As DateTime, ByVal SourceMessageID As String, ByVal TargetMessageID As String, ByRef sresults As String)

		Dim sLine As String
		Dim sFilename As String

		sFilename = GetLoggingDirectory("SF", "Debug") & "\" & GetFilenameFromDate("SF", "Debug", StartDate)

		Try
			Using oFS As New IO.StreamReader(System.IO.File.Open(sFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
				While Not oFS.EndOfStream
					sLine = oFS.ReadLine()
					' Only the first line with the bracketed ID is returned. Leaving the Using
					' block disposes the reader.
					If InStr(1, sLine, "[" & SourceMessageID & "]") <> 0 Then
						sresults = sresults & sLine & vbCrLf
						GetRouteInformationFromSFLogs = 1
						Exit Function
					End If
				End While
			End Using
		Catch ex As Exception

		End Try

		GetRouteInformationFromSFLogs = 0
	End Function


	Private Function GetRouteInformationFromLSLogs(ByVal StartDate As DateTime, ByVal SourceMessageID As String, ByVal TargetMessageID As String, ByRef sresults As String) As Integer

		Dim sFilename As String
		sFilename = GetLoggingDirectory("LS", "Debug") & "\" & GetFilenameFromDate("LS", "Debug", StartDate)

		Dim sLine As String
		Try
			Using oFS As New IO.StreamReader(System.IO.File.Open(sFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
				While Not oFS.EndOfStream
					sLine = oFS.ReadLine()
					If InStr(1, sLine, "[" & SourceMessageID & "]") <> 0 Then
						sresults = sresults & sLine & vbCrLf
						Return 1
					End If
				End While
			End Using
		Catch ex As Exception

		End Try

		Return 0

	End Function


	''' <summary>
	''' Given a TargetMsgID, return any mta service logs that relate to it
	''' </summary>
	Private Function GetLogMatches(ByVal Filename As String, ByVal SourceMessageID As String) As String
		Dim sLine As String
		Dim s As String = ""

		Try
			Using oFS As New IO.StreamReader(System.IO.File.Open(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
				While Not oFS.EndOfStream
					sLine = oFS.ReadLine()
					Try
						If InStr(1, sLine, SourceMessageID) <> 0 Then
							' Lines are joined with CRLF, with no trailing newline.
							If s.Length = 0 Then
								s = sLine
							Else
								s = s & vbCrLf & sLine
							End If
						End If
					Catch ex As Exception

					End Try
				End While
			End Using
			Return s
		Catch ex As Exception
			' The error text is returned in place of matches, so callers see it as a non-empty
			' result.
			Return "Error with reading log file " & Filename & ". Error " & ex.Message & vbCrLf
		End Try

	End Function

End Module
End Namespace
