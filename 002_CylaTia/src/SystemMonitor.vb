' Samples performance counters and values fetched through RegistryAccess, keeps a short rolling
' history for each, and renders them as JSON fragments or HTML tables. CounterSettings describes
' one metric: FetchValue reads its current value, AddDataPoint appends it to a bounded queue, and
' SerializeHistory and Serialize turn that queue into output. SystemMonitor.AddCounters builds the
' fixed catalogue of metrics, and its SerializeCounters reads each one once for an immediate
' report. SystemMonitorService keeps its own catalogue, samples every entry on a background thread
' started by StartMonitoring, and serializes the accumulated histories on demand until
' StopMonitoring ends the loop.
Imports System.Reflection
Imports System
Imports System.Diagnostics
Imports System.Threading
Imports CylaTia.Administration
Imports System.Web.HttpUtility


''' <summary>
''' Keeps no state between calls: the catalogue and snapshot methods build everything they use
''' afresh.
''' </summary>
Public Class SystemMonitor

    ''' <summary>
    ''' In SerializeHistory and both SerializeCounters methods, any value other than JSON takes the
    ''' HTML branch; Serialize returns an empty string for it.
    ''' </summary>
    Public Enum CounterOutputFormat
        JSON
        HTML
    End Enum

    ''' <summary>
    ''' The four PerfCounter members are read through Windows performance counters; the rest, Series
    ''' included, go through RegistryAccess, and SerializeValue formats Series like a plain number.
    ''' </summary>
    Public Enum MonitorCounterType
        LongValue
        ElapsedValue
        PerfCounter
        PerfCounterMegaBytes
        PerfCounterPercentage
        PerfCounterBytes
        Series
    End Enum


    ''' <summary>
    ''' One timestamped sample; the UTC time is taken when the point is constructed, so it marks the
    ''' moment of storing, which for a performance counter is about one second after its first
    ''' sample.
    ''' </summary>
    Public Class DataPoint
        Public DataValue As Double
        Public UTCTime As DateTime

        Public Sub New(ByVal lDataValue As Double)

            DataValue = lDataValue
            UTCTime = Now.ToUniversalTime()


        End Sub

    End Class

    ''' <summary>
    ''' Describes one metric and owns its rolling history. For performance counters KeyName is the
    ''' category and ValueName the counter; for other metrics KeyName is the key path and ValueName
    ''' the value name passed to RegistryAccess.
    ''' </summary>
    Public Class CounterSettings

        Public KeyName As String
        Public ValueName As String
        Public CounterName As String
        Public InstanceName As String
        Public CounterValue As Double
        Public ValueType As MonitorCounterType
        Public SampleSize As Long
        Public Title As String
        ''' <summary>
        ''' Oldest point first; AddDataPoint caps it at SampleSize entries.
        ''' </summary>
        Public History As New Queue(Of DataPoint)

        ''' <summary>
        ''' Recomputed only by the JSON branch of SerializeHistory, starting from 0, so it is never
        ''' negative and is current only right after that call.
        ''' </summary>
        Public HistoryMaxValue As Double

        ''' <summary>
        ''' Decides which read path FetchValue takes and how Serialize builds the title.
        ''' </summary>
        Public Function IsPerMonCounter() As Boolean

            Return ValueType = MonitorCounterType.PerfCounter Or
                   ValueType = MonitorCounterType.PerfCounterBytes Or
                   ValueType = MonitorCounterType.PerfCounterMegaBytes Or
                   ValueType = MonitorCounterType.PerfCounterPercentage


        End Function

        ''' <summary>
        ''' Trims from the front until there is room, then appends: with SampleSize 20, a full queue
        ''' of 20 drops its oldest point before the new one arrives and stays at 20. The Count &gt;
        ''' 0 guard stops the loop on an empty queue when SampleSize is 0 or less, which leaves a
        ''' history of one point.
        ''' </summary>
        Public Function AddDataPoint() As Boolean

            Do While History.Count > 0 And History.Count >= SampleSize
                History.Dequeue()
            Loop

            History.Enqueue(New DataPoint(CounterValue))

        End Function

        ''' <summary>
        ''' lValueType defaults to 0, the first enum member, LongValue.
        ''' </summary>
        Public Sub New(ByVal sCounterName As String, _
                       ByVal sKeyName As String, _
                       ByVal sValueName As String, _
                       Optional ByVal lValueType As MonitorCounterType = 0, _
                       Optional ByVal sInstanceName As String = "_Total", _
                       Optional ByVal sTitle As String = "")


            CounterName = sCounterName
            KeyName = sKeyName
            ValueName = sValueName
            ValueType = lValueType
            InstanceName = sInstanceName
            Title = sTitle

            ' Fixed here; a different history length can only be set afterwards through the public
            ' field.
            SampleSize = 20

        End Sub

        ''' <summary>
        ''' Reads the current value into CounterValue and appends it to History only when Store is
        ''' True and the read succeeded. Each performance-counter read blocks the calling thread for
        ''' one second, so a pass over many counters is slow.
        ''' </summary>
        Public Sub FetchValue(Optional ByVal Store As Boolean = False)

            Dim bStore As Boolean = True

            If IsPerMonCounter() = True Then

                Dim cPerfCounter As New PerformanceCounter
                cPerfCounter.CategoryName = KeyName
                cPerfCounter.CounterName = ValueName

                ' For Process counters the instance is a process name; if no such process is
                ' running, CounterValue keeps its previous value, no sampling delay occurs and
                ' nothing is stored.
                If cPerfCounter.CategoryName = "Process" _
                   And Process.GetProcessesByName(InstanceName).Length <= 0 Then
                    'This Process does not exist, no need for the performance counter check
                    bStore = False
                Else
                    cPerfCounter.InstanceName = InstanceName

                    Try

                        'Get a sample and wait a sec
                        Dim CounterSample1 = cPerfCounter.NextSample()
                        ' Calculate derives a rate from two samples, so this one-second gap sets
                        ' the measurement window.
                        Thread.Sleep(1000)
                        Dim CounterSample2 = cPerfCounter.NextSample()
                        CounterValue = CounterSample.Calculate(CounterSample1, CounterSample2)

                        'This should be a percentage, however the counters return a representation depending on the number of 
                        'cores.  The code below corrects the problem.  (NB This may not be the best way to do this so check
                        'at some point)
                        If cPerfCounter.CategoryName = "Process" Then
                            ' For example, a raw 200 on a host with 4 processors is stored as 50.
                            CounterValue = CounterValue / Environment.ProcessorCount
                        End If

                    Catch ex As Exception
                        ' Any failure, such as an unknown category, counter or instance, reports 0
                        ' but keeps that 0 out of History.
                        CounterValue = 0
                        bStore = False
                    End Try

                End If

            Else
                ' Non-performance metrics pass KeyName and ValueName to
                ' RegistryAccess.GetRegistryLong; InstanceName plays no part on this path.
                CounterValue = RegistryAccess.GetRegistryLong(KeyName, ValueName, 0, "")
            End If

            ' Reads on the RegistryAccess path always leave bStore True, so they are stored
            ' whenever Store is True.
            If Store = True And bStore = True Then
                AddDataPoint()
            End If

        End Sub

        ''' <summary>
        ''' JSON output is a bare fragment, "Labels":[...],"Values":[...], without braces, which
        ''' Serialize wraps. Labels are whole Unix seconds and values use the invariant culture, so
        ''' 2.5 is written with a dot; the HTML branch writes values in the current culture.
        ''' </summary>
        Public Function SerializeHistory(Optional ByVal Scope As String = "", Optional ByVal OutputFormat As CounterOutputFormat = CounterOutputFormat.JSON) As String

            Dim bHasItem As Boolean = False
            If OutputFormat = CounterOutputFormat.JSON Then
                Dim Labels As String = ""
                Dim DataPoints As String = ""

                ' Reset so the maximum reflects only the points now in History.
                HistoryMaxValue = 0

                For Each DP In History
                    ' Subtracting the 1970 epoch and converting TotalSeconds to Long rounds to the
                    ' nearest second: a point 90.6 seconds after the epoch is labelled 91.
                    Dim UnixTimestamp As Long = (DP.UTCTime - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds

                    If Not String.IsNullOrEmpty(Labels) Then Labels += ","
                    Labels += UnixTimestamp.ToString
                    'Need to insure techically correct decimal, I hope the toString handles it
                    If Not String.IsNullOrEmpty(DataPoints) Then DataPoints += ","
                    ' Example: a history of 0.2, 0.8, 0.5 leaves HistoryMaxValue at 0.8, which
                    ' makes Serialize add NumTicksY.
                    HistoryMaxValue = Math.Max(HistoryMaxValue, DP.DataValue)
                    DataPoints += DP.DataValue.ToString("G", System.Globalization.CultureInfo.InvariantCulture)
                Next


                Return """Labels"":[" & Labels & "]," & """Values"":[" & DataPoints & "]"

            Else ' Output HTML
                Dim sResult As String = "<table>"
                sResult += "<tr><td>Key</td><td>Value</td></tr>"


                For Each DP In History
                    Dim UnixTimestamp As Long = (DP.UTCTime - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds
                    sResult += "<tr><td>" & UnixTimestamp & "</td>" & "<td>" & DP.DataValue & "</td></tr>"

                Next

                sResult += "</table>"

                Return sResult

            End If

        End Function

        ''' <summary>
        ''' Formats CounterValue for the HTML snapshot; percentages, megabytes and bytes get a unit
        ''' suffix, and other types are plain numbers.
        ''' </summary>
        Public Function SerializeValue() As String

            If ValueType = MonitorCounterType.LongValue Then
                Return CStr(CounterValue)
            ElseIf ValueType = MonitorCounterType.ElapsedValue Then

                'Adding logic to cope with different time types - based on the time difference

                Dim epoch As New DateTime(1970, 1, 1)
                ' ElapsedValue treats the stored number as Unix seconds and reports how long ago
                ' that moment was.
                Dim counterTime As DateTime = epoch.AddSeconds(CounterValue)

                Dim timeDifference = DateTime.UtcNow - counterTime

                Dim unit = "s"
                Dim val As Double = 0

                ' The largest non-zero component chooses the unit, and the total in that unit is
                ' shown: 1 day 3 hours gives TotalDays 1.125, printed as "1.1d ago". A time in the
                ' future, now, or under one second ago leaves val at 0 and yields "0s ago".
                If timeDifference.Days > 0 Then
                    unit = "d"
                    val = timeDifference.TotalDays
                ElseIf timeDifference.Hours > 0 Then
                    unit = "h"
                    val = timeDifference.TotalHours
                ElseIf timeDifference.Minutes > 0 Then
                    unit = "m"
                    val = timeDifference.TotalMinutes
                ElseIf timeDifference.Seconds > 0 Then
                    unit = "s"
                    val = timeDifference.TotalSeconds
                End If


                ' The 0.# pattern keeps at most one decimal, with the separator of the current
                ' culture.
                Return String.Format("{0:0.#}{1} ago", val, unit)
            ElseIf ValueType = MonitorCounterType.PerfCounterPercentage Then
                Return CStr(CounterValue) & "%"
            ElseIf ValueType = MonitorCounterType.PerfCounterMegaBytes Then
                Return CStr(CounterValue) & "MB"
            ElseIf ValueType = MonitorCounterType.PerfCounterBytes Then
                Return CStr(CounterValue) & "B"
            End If

            Return CStr(CounterValue)

        End Function

        ''' <summary>
        ''' Builds one keyed JSON member, "CounterName": {Labels, Values, chart hints, Title}; the
        ''' caller adds separators and the enclosing object.
        ''' </summary>
        Public Function Serialize(Optional ByVal Scope As String = "", Optional ByVal OutputFormat As CounterOutputFormat = CounterOutputFormat.JSON) As String

            Dim sResult As String = ""
            Dim sCounterTitle As String

            If OutputFormat = CounterOutputFormat.JSON Then

                'JSON example
                '{
                '   "Counters" : [ { "CounterName" : "System Memory Usage", "Labels" [0,10,20,40], "Values" [100,200,300,400]}]
                '}

                sResult += """" & CounterName & """: {" & SerializeHistory(Scope, OutputFormat)

                ' SerializeHistory has to run first, above, because the NumTicksY check below
                ' reads the HistoryMaxValue it recomputes.
                If IsPerMonCounter() = True Then

                    ' Performance counters ignore Title and are named from category, counter and
                    ' instance: "Processor Information", "% Processor Time" and "_Total" give
                    ' "Processor Information % Processor Time-_Total"; an empty instance drops the
                    ' dash part.
                    sCounterTitle = KeyName + " " + ValueName & IIf(String.IsNullOrEmpty(InstanceName), "", "-" & InstanceName)
                    If ValueType = MonitorCounterType.PerfCounterPercentage Then
                        ' Percentage charts get a fixed maximum of 100, emitted as a JSON string.
                        sResult += ",""MaxValue"":""" & 100 & """"
                        sResult += ",""formatStringY"":""%#d"""
                    End If

                Else

                    'Set number of ticks if values are low - to (hopefully) prevent the graph just moving between 15 and 20 makes it look very volatile
                    If HistoryMaxValue <= 1 Then sResult += ",""NumTicksY"":" & 1

                    ' A non-empty Title takes precedence over CounterName.
                    If Not String.IsNullOrEmpty(Title) Then
                        sCounterTitle = Title
                    Else
                        sCounterTitle = CounterName
                    End If

                    sResult += ",""formatStringY"":""%#d"""

                End If

                sResult += ",""Title"":""" & sCounterTitle & """"

                'Close the line
                sResult += "}"

            End If

            Return sResult


        End Function

    End Class

    ''' <summary>
    ''' Appends the whole catalogue to CounterList without clearing it, so calling it on a filled
    ''' list duplicates every entry. Process entries give a process name as their instance; entries
    ''' of type LongValue give a key path and value name for RegistryAccess.
    ''' </summary>
    Public Function AddCounters(ByRef CounterList As List(Of CounterSettings), Optional ByVal Scope As String = "") As Long

        CounterList.Add(New CounterSettings("SystemMemoryAvailable", "Memory", "Available MBytes", MonitorCounterType.PerfCounterMegaBytes, "", "System CPU Usage"))
        CounterList.Add(New CounterSettings("SystemProcessor", "Processor Information", "% Processor Time", MonitorCounterType.PerfCounterPercentage, "_Total", ""))
        CounterList.Add(New CounterSettings("PhysicalDiskAvgQueueLength", "PhysicalDisk", "Avg. Disk sec/Transfer", MonitorCounterType.PerfCounter, "_Total", ""))

        CounterList.Add(New CounterSettings("IMAPServiceMemory", "Process", "Working Set", MonitorCounterType.PerfCounterBytes, "MEIMAPS", "IMAP Memory Usage (in Bytes)"))
        CounterList.Add(New CounterSettings("IMAPServiceProcessor", "Process", "% Processor Time", MonitorCounterType.PerfCounterPercentage, "MEIMAPS", "IMAP Service CPU Usage (%)"))

        CounterList.Add(New CounterSettings("SMTPConnectorMemory", "Process", "Working Set", MonitorCounterType.PerfCounterBytes, "MESMTPC", "SMTP Memory Usage (in Bytes)"))
        CounterList.Add(New CounterSettings("SMTPConnectorProcessor", "Process", "% Processor Time", MonitorCounterType.PerfCounterPercentage, "MESMTPC", "SMTP Service CPU Usage (%)"))

        CounterList.Add(New CounterSettings("MailTransferAgentMemory", "Process", "Working Set", MonitorCounterType.PerfCounterBytes, "MEMTA", "MTA Memory Usage (in Bytes)"))
        CounterList.Add(New CounterSettings("MailTransferAgentProcessor", "Process", "% Processor Time", MonitorCounterType.PerfCounterPercentage, "MEMTA", "MTA Service CPU Usage (%)"))

        CounterList.Add(New CounterSettings("PostofficeConnectorMemory", "Process", "Working Set", MonitorCounterType.PerfCounterBytes, "MEPOC", "Postoffice Connector Memory Usage (in Bytes)"))
        CounterList.Add(New CounterSettings("PostofficeConnectorProcessor", "Process", "% Processor Time", MonitorCounterType.PerfCounterPercentage, "MEPOC", "Postoffice Connector CPU Usage (%)"))

        CounterList.Add(New CounterSettings("POPServiceMemory", "Process", "Working Set", MonitorCounterType.PerfCounterBytes, "MEPOPS", "POP Memory Usage (in Bytes)"))
        CounterList.Add(New CounterSettings("POPServiceProcessor", "Process", "% Processor Time", MonitorCounterType.PerfCounterPercentage, "MEPOPS", "POP Service CPU Usage (%)"))

        CounterList.Add(New CounterSettings("IndexingServiceMemory", "Process", "Working Set", MonitorCounterType.PerfCounterBytes, "MEMIS", "Indexing Service Memory Usage (in Bytes)"))
        CounterList.Add(New CounterSettings("IndexingServiceProcessor", "Process", "% Processor Time", MonitorCounterType.PerfCounterPercentage, "MEMIS", "Indexing Service CPU Usage (%)"))

        CounterList.Add(New CounterSettings("MigrationServiceMemory", "Process", "Working Set", MonitorCounterType.PerfCounterBytes, "MEDMS", "Migration Service Memory Usage (in Bytes)"))
        CounterList.Add(New CounterSettings("MigrationServiceProcessor", "Process", "% Processor Time", MonitorCounterType.PerfCounterPercentage, "MEDMS", "Migration Service CPU Usage (%)"))

        CounterList.Add(New CounterSettings("IMAPConnections", "SOFTWARE\CylaTia\CylaTia\Services\IMAP\Counters", "Connections", MonitorCounterType.LongValue, "_Total", "IMAP Connections"))

        CounterList.Add(New CounterSettings("POPConnections", "SOFTWARE\CylaTia\CylaTia\Services\POP\Counters", "Connections", MonitorCounterType.LongValue, "_Total", "POP Connections"))

        CounterList.Add(New CounterSettings("HTTPConnections", "SOFTWARE\CylaTia\CylaTia\Services\HTTPMail\Counters", "Connections", MonitorCounterType.LongValue, "_Total", "HTTP/EAS Service Connections"))
        CounterList.Add(New CounterSettings("HTTPIISConnections", "SOFTWARE\CylaTia\CylaTia\Services\HTTPMail\Counters", "IIS Connections", MonitorCounterType.LongValue, "_Total", "HTTP/EAS IIS Connections"))

        CounterList.Add(New CounterSettings("SMTPInboundConnections", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Counters", "Inbound Connections", MonitorCounterType.LongValue, "_Total", "SMTP Inbound Connections"))
        CounterList.Add(New CounterSettings("SMTPOutboundConnections", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Counters", "Outbound Connections", MonitorCounterType.LongValue, "_Total", "SMTP Outbound Connections"))

        CounterList.Add(New CounterSettings("SMTPInboundQueueLengthDisplay", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Inbound Queue Length", MonitorCounterType.LongValue, "_Total", "SMTP Inbound Messages Waiting for Processing"))
        CounterList.Add(New CounterSettings("SMTPOutboundQueueLengthDisplay", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Outbound Queue Length", MonitorCounterType.LongValue, "_Total", "Messages Waiting for External SMTP Delivery"))

        CounterList.Add(New CounterSettings("PostofficeInboundQueueLengthDisplay", "SOFTWARE\CylaTia\CylaTia\Connectors\SF", "Inbound Queue Length", MonitorCounterType.LongValue, "_Total", "WebMail/EAS Messages Waiting for Delivery"))
        CounterList.Add(New CounterSettings("PostofficeOutboundQueueLengthDisplay", "SOFTWARE\CylaTia\CylaTia\Connectors\SF", "Outbound Queue Length", MonitorCounterType.LongValue, "_Total", "Messages Waiting for Message Store Delivery"))

        CounterList.Add(New CounterSettings("ListInboundQueueLengthDisplay", "SOFTWARE\CylaTia\CylaTia\Connectors\LS", "Inbound Queue Length", MonitorCounterType.LongValue, "_Total", "List Server Messages Waiting for Delivery"))
        CounterList.Add(New CounterSettings("ListOutboundQueueLengthDisplay", "SOFTWARE\CylaTia\CylaTia\Connectors\LS", "Outbound Queue Length", MonitorCounterType.LongValue, "_Total", "Messages Waiting for List Server Processing"))

        CounterList.Add(New CounterSettings("Greylisting", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Counters", "Greylist Message Scans", MonitorCounterType.LongValue, "_Total", "Greylist Message Detections"))
        CounterList.Add(New CounterSettings("DNSBlacklist", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Counters", "RDNS Tested", MonitorCounterType.LongValue, "_Total", "RDNS Messages Detected"))
        CounterList.Add(New CounterSettings("PTRRecord", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Counters", "PTR Missing Scans", MonitorCounterType.LongValue, "_Total", "PTR Missing Detections"))
        CounterList.Add(New CounterSettings("SPF", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Counters", "SPF Scans", MonitorCounterType.LongValue, "_Total", "SPF Detections"))
        CounterList.Add(New CounterSettings("URLBlacklist", "SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Counters", "0", MonitorCounterType.LongValue, "XBL Message Scans", "XBL Message Detections"))
        CounterList.Add(New CounterSettings("Antivirus", "SOFTWARE\CylaTia\CylaTia\Agents\MTA\Filters\MTAFILTER\Counters", "Antivirus Total Scans", MonitorCounterType.LongValue, "_Total", "Antivirus Detected"))

        ' The Bayesian and SpamAssassin entries are added only when RegistryAccess returns 1 for
        ' their flag under the MTAFILTER key.
        If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Agents\MTA\Filters\MTAFILTER", "Bayesian Filtering Status", 0, "") = 1 Then
            CounterList.Add(New CounterSettings("Bayesian", "SOFTWARE\CylaTia\CylaTia\Agents\MTA\Filters\MTAFILTER\Counters", "Bayesian Total Scans", MonitorCounterType.LongValue, "_Total", "Bayesian Detections"))
        End If

        If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Agents\MTA\Filters\MTAFILTER", "SpamAssassin Enabled", 0, "") = 1 Then
            CounterList.Add(New CounterSettings("SpamAssassin", "SOFTWARE\CylaTia\CylaTia\Agents\MTA\Filters\MTAFILTER\Counters", "SA Total Scans", MonitorCounterType.LongValue, "_Total", "SA Detections"))
        End If

        CounterList.Add(New CounterSettings("DKIM", "SOFTWARE\CylaTia\CylaTia\Agents\MTA\Filters\MTAFILTER\Counters", "DKIM Scans", MonitorCounterType.LongValue, "_Total", "DKIM Detections"))

    End Function

    ''' <summary>
    ''' Gives an immediate snapshot: each call builds a fresh catalogue and reads every metric once
    ''' without storing, so histories stay empty and JSON members carry empty Labels and Values
    ''' arrays. With 17 performance counters each waiting a second, a call can take that long;
    ''' counters for processes that are not running skip the wait.
    ''' </summary>
    Public Function SerializeCounters(Optional ByVal Scope As String = "", Optional ByVal OutputFormat As CounterOutputFormat = CounterOutputFormat.JSON) As String

        Dim CounterList As New List(Of CounterSettings)
        AddCounters(CounterList, Scope)

        If OutputFormat = CounterOutputFormat.JSON Then
            Dim sResult As String = "{'Counters':[" & vbCrLf

            ' Go through all the counters and get the value (for non perfcounters just read the value - for perf counters then access via the monitored processes)
            For Each Counter In CounterList
                Counter.FetchValue()

                If Not String.IsNullOrEmpty(sResult) Then sResult += ","
                sResult += """" & Counter.CounterName & """:""" & Counter.Serialize(, CounterOutputFormat.JSON) & """"
            Next


            sResult += "]}"

            Return sResult
        End If

        ' We have a non-JSON result so seriealize HTML for now
        Dim sAllResults = "<table>"
        sAllResults += "<tr><td>Key</td><td>Item</td><td>Value</td></tr>"

        For Each Counter In CounterList
            Counter.FetchValue()
            ' Each row shows the metric key, its ValueName and the unit-formatted current value.
            sAllResults += "<tr><td>" & Counter.CounterName & "</td><td>" & Counter.ValueName & "</td><td>" & Counter.SerializeValue() & "</td></tr>"
        Next
        sAllResults += "</table>"

        sAllResults += "</body>"
        sAllResults += "</html>"

        Return sAllResults
    End Function

End Class


''' <summary>
''' Keeps one catalogue alive across samples so histories accumulate. The worker thread is created
''' in the constructor but runs only after StartMonitoring fills CounterList; SerializeCounters
''' reads whatever the worker has collected so far.
''' </summary>
Public Class SystemMonitorService

    Dim WorkerThread As Thread
    ''' <summary>
    ''' Set by StopMonitoring and checked once per pass, so the worker finishes its current pass and
    ''' sleep before exiting.
    ''' </summary>
    Dim bTerminate As Boolean = False
    ''' <summary>
    ''' Pause in milliseconds after each pass; the real interval is longer because each sampled
    ''' performance counter adds a one-second wait.
    ''' </summary>
    Public SampleFrequency As Long
    ' Counter monitoring objects (to hold history and fetch when required)
    Dim CounterList As New List(Of SystemMonitor.CounterSettings)

    Public Sub New(ByVal lSampleFrequency As Long, Optional ByVal Scope As String = "")

        SampleFrequency = lSampleFrequency

        WorkerThread = New Thread(AddressOf MonitoringWorkerThread)

    End Sub

    Public Sub New()

        ' Default pause of five seconds between passes.
        SampleFrequency = 5000

        WorkerThread = New Thread(AddressOf MonitoringWorkerThread)

    End Sub

    ''' <summary>
    ''' Each pass stores a fresh point for every counter that reads successfully, so each History
    ''' grows by one point per pass until it reaches SampleSize.
    ''' </summary>
    Public Sub MonitoringWorkerThread()

        While Not bTerminate

            For Each Counter In CounterList
                Counter.FetchValue(True)
            Next

            Thread.Sleep(SampleFrequency)

        End While


        Console.WriteLine("Terminate")

    End Sub

    ''' <summary>
    ''' JSON output joins each counter's Serialize member into {"Counters":{...}}, leaving out
    ''' counters with no points yet, such as one for a process that has not been running. HTML
    ''' output lists every counter, empty ones included, as a heading followed by its history table.
    ''' </summary>
    Public Function SerializeCounters(Optional ByVal Scope As String = "", Optional ByVal OutputFormat As SystemMonitor.CounterOutputFormat = SystemMonitor.CounterOutputFormat.JSON)


        Dim sResult As String = ""

        If OutputFormat = SystemMonitor.CounterOutputFormat.JSON Then

            For Each Counter In CounterList
                If Counter.History.Count > 0 Then
                    If Not String.IsNullOrEmpty(sResult) Then sResult += ","
                    sResult += Counter.Serialize(Scope, OutputFormat)
                End If

            Next


            Return "{""Counters"":{" & sResult & "}}"

        Else
            For Each Counter In CounterList

                If Not String.IsNullOrEmpty(sResult) Then sResult += "<br/>"
                sResult += "<h2>" & Counter.CounterName & "</h2><br/>" & Counter.SerializeHistory(Scope, OutputFormat)

            Next


        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Call once: a second call would append the catalogue again and start an already started
    ''' Thread, which throws.
    ''' </summary>
    Sub StartMonitoring()
        Dim oSystemMonitor As New SystemMonitor
        oSystemMonitor.AddCounters(CounterList, "")

        WorkerThread.Start()
    End Sub

    Sub StopMonitoring()
        ' Only requests the stop; the method returns without waiting for the worker thread to end.
        bTerminate = True
    End Sub

End Class
