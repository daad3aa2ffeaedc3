' On each tick of the service's ping timer, this handler runs the periodic license, update and IP
' refresh work, starts one ping thread per monitored machine, and turns the round trips collected
' in MachineListRoundTrip into statistics, alerts and an HTML status page. Per-machine samples
' pile up in AvgTable, a rolling window from which average, minimum, maximum and loss are derived
' and copied as text into PingTable rows. AlertTable rows hold each rule's Tripped flag and
' OverThresholdSince time from one tick to the next, and those drive log entries, email threads
' and row colors. The PrimaryHeartbeat and SecondaryHeartbeat flags, set while their own rows are
' processed, decide whether ordinary machines record samples, raise alerts and get exported. The
' finished page is handed to a separate thread through WebMonitorOutputStr once the export
' interval has passed.
Imports System.ServiceProcess
Imports System.IO
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Threading
Imports System.Timers
Imports System.Drawing
Partial Public Class RalraDor
    Inherits System.ServiceProcess.ServiceBase


#Region "Ping Monitor Routines: Ping Timer"
    'call Ping results for each ping object that has information available at timer call
    Private Sub PingTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles PingTimer.Elapsed
        ' Everything below runs inside one Try, so any exception ends this tick early with a
        ' logged message, and the next Elapsed event starts again from the top with fresh locals.
        Try
            ' These locals are rebuilt on every tick. Anything that must survive between ticks
            ' lives in class fields or in the rows of PingTable, AvgTable and AlertTable.
            Dim deviationAverage As Integer
            Dim deviationCount As Integer
            Dim deviationTotal As Long
            Dim gridColor As String
            Dim backgroundColor As String
            Dim foreColor As String
            Dim deviationHigh As Integer
            Dim deviationHighCount As Integer
            Dim deviationHighTotal As Long
            Dim HTMLOut As String
            Dim WebMonitorTimeSpan As TimeSpan
            Dim waitScan As TimeSpan
            Dim sLicenseExpires As TimeSpan
            Dim updateCheckTimeRemaining As TimeSpan
            Dim uptimeSpan As TimeSpan
            Dim currentAvg As Integer
            Dim pLatencyTotal As Integer
            Dim actualReply As Integer
            Dim pLoss As Double
            Dim actualLost As Integer
            Dim pSampleCount As Integer
            Dim currentMax As Integer
            Dim currentMin As Integer
            Dim lastAvgRowIndex As Integer
            Dim latencyVisualCount As Integer
            Dim latencyVisualAlert As Integer
            Dim lossVisualCount As Integer
            Dim lossVisualAlert As Integer
            Dim avgSampleCount As Integer
            Dim pLatency As Integer
            Dim runAlert As Boolean
            Dim ActiveAlert As Boolean
            Dim OfflineTimeSpan As TimeSpan
            Dim ComputerOfflineSeconds As Integer
            Dim alertView As DataView
            Dim PingTableRowAlert As DataRowView
            Dim OvertimeTimeSpan As TimeSpan
            Dim OvertimeSeconds As Integer
            Dim OvertimeTimeSpanLoss As TimeSpan
            Dim OvertimeSecondsLoss As Integer
            Dim licenseTimeRemaining As TimeSpan
            ' The remaining time is UpdateCheckInterval seconds after UpdateCheckLast, minus now.
            ' Example: with an interval of 86400 and a last check 86410 seconds ago, the result is
            ' -10, so both checks run on this tick.
            updateCheckTimeRemaining = DateAdd(DateInterval.Second, UpdateCheckInterval, UpdateCheckLast) - Now
            If updateCheckTimeRemaining.TotalSeconds < 0 Then
                ' The time is stamped before the calls. A check that throws is caught by the outer
                ' handler and waits a full interval before it runs again, rather than repeating on
                ' every tick.
                UpdateCheckLast = Now
                CheckLicense()
                CheckUpdate()
            End If
            ' IP refresh uses a fixed period of 3600 seconds after UpdateIPLast. A negative span
            ' means that hour has passed.
            waitScan = DateAdd(DateInterval.Second, 3600, UpdateIPLast) - Now
            ' Both countdowns are logged in seconds. A negative update countdown means the checks
            ' above have just run on this tick.
            OutputErr("PingTimer Subroutine Begin - Seconds to License/Update check:" & updateCheckTimeRemaining.TotalSeconds.ToString & " Seconds to IP update:" & waitScan.TotalSeconds.ToString)
            If waitScan.TotalSeconds < 0 Then
                UpdateIPLast = Now
                ' UpdateIPs runs before any pinging, so addresses refreshed here are the ones
                ' copied into MachineListAddress below.
                UpdateIPs()
            End If
            'build HTML activity page for running ping tests
            'add auto refresh and viewport Meta tags, no cacheMeta tag
            HTMLOut = ""
            ' The refresh meta tag makes a browser reload the page every WebMonitorPageInterval
            ' seconds. Chr(34) supplies the double quotes, and Str puts a leading space before
            ' positive numbers, so the value reads like " 30".
            HTMLOut &= "<META HTTP-EQUIV=" & Chr(34) & "refresh" & Chr(34) & " CONTENT=" & Chr(34) & Str(WebMonitorPageInterval) & Chr(34) & ">"
            HTMLOut &= "<meta name=" & Chr(34) & "viewport" & Chr(34) & " content=" & Chr(34) & "width=device-width; initial-scale=1.0; maximum-scale=1.0;" & Chr(34) & ">"
            ' The no-cache directive keeps each reload from showing a stale copy of the exported
            ' page.
            HTMLOut &= "<META HTTP-EQUIV=" & Chr(34) & "CACHE-CONTROL" & Chr(34) & " CONTENT=" & Chr(34) & "NO-CACHE" & Chr(34) & ">"
            'set the page style
            HTMLOut &= "<head>" & cr
            HTMLOut &= "<style type=" & Chr(34) & "text/css" & Chr(34) & ">" & cr
            HTMLOut &= "<!--" & cr
            ' The page body is black with white text. Machine rows override these colors with the
            ' values from GetColor.
            HTMLOut &= "body {background-color:black;color:white;font-family:" & Chr(34) & "Segoe UI" & Chr(34) & ",Arial,Helvetica;font-size:10px}" & cr
            HTMLOut &= "-->" & cr
            HTMLOut &= "</style>" & cr
            HTMLOut &= "</head>" & cr

            'title with mode notes
            HTMLOut &= "<span style=" & Chr(34) & "font-size:14px;font-weight:bold" & Chr(34) & ">" & WebFormName & "</span>"

            ' The title gets mode notes: fuchsia for deviation mode and yellow for an available
            ' update. Each color is written as an rgb() string built from the System.Drawing
            ' known-color components.
            If deviationMode Then
                foreColor = "rgb(" & Str(Color.Fuchsia.R) & "," & Str(Color.Fuchsia.G) & "," & Str(Color.Fuchsia.B) & ")"
                HTMLOut &= "<span style=" & Chr(34) & "font-size:14px;color:" & foreColor & Chr(34) & ">" & " - Deviation Mode</span>"
            End If

            If updateAvailable Then
                foreColor = "rgb(" & Str(Color.Yellow.R) & "," & Str(Color.Yellow.G) & "," & Str(Color.Yellow.B) & ")"
                HTMLOut &= "<span style=" & Chr(34) & "font-size:14px;color:" & foreColor & Chr(34) & ">" & " - Update Available</span>"
            End If
            ' The Service Mode label is always appended, and its <br> ends the title line.
            HTMLOut &= "<span style=" & Chr(34) & "font-size:14px;color:" & "red" & Chr(34) & ">" & " - Service Mode</span>" & "<br>"

            ' GetColor is called once per component, keyed by name. backgroundColor and foreColor
            ' are reused and reassigned for every machine row further down.
            backgroundColor = "rgb(" & Str(GetColor("normalrow").r) & "," & Str(GetColor("normalrow").g) & "," & Str(GetColor("normalrow").b) & ")"
            foreColor = "rgb(" & Str(GetColor("header").r) & "," & Str(GetColor("header").g) & "," & Str(GetColor("header").b) & ")"
            gridColor = "rgb(" & Str(GetColor("grid").r) & "," & Str(GetColor("grid").g) & "," & Str(GetColor("grid").b) & ")"
            'build table header based on user selection for columns
            HTMLOut = HTMLOut & "<table bordercolor = " & Chr(34) & "#323232" & Chr(34) & "  Border =0 CELLSPACING=1 CELLPADDING=1 style=" & Chr(34) & "table-layout:fixed;font-family:" & Chr(39) & "Segoe UI" & Chr(39) & ",Arial,Helvetica;font-size:11px;background-color:" & gridColor & Chr(34) & ">" & cr
            ' In this header row, only the header foreground uses the "header" key; the background
            ' reuses "normalrow".
            HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "color:" & foreColor & ";background-color:" & backgroundColor & Chr(34) & ">" & cr
            'name
            If WebMonitorColumns.Item(0) Then
                ' WebMonitorColumns indexes 0 to 9 switch the ten columns on or off. The data rows
                ' below test the same indexes in the same order, so a change to one list must be
                ' mirrored in the other, or cells will shift under the wrong headings.
                HTMLOut = HTMLOut & "<td width=120 align=" & Chr(34) & "left" & Chr(34) & ">Name</td>" & cr
            End If
            'address
            If WebMonitorColumns.Item(1) Then
                HTMLOut = HTMLOut & "<td width=120 align=" & Chr(34) & "left" & Chr(34) & ">Address</td>" & cr
            End If
            'IP
            If WebMonitorColumns.Item(2) Then
                HTMLOut = HTMLOut & "<td width=100 align=" & Chr(34) & "left" & Chr(34) & ">IP</td>" & cr
            End If
            'current
            If WebMonitorColumns.Item(3) Then
                HTMLOut = HTMLOut & "<td width=77 align=" & Chr(34) & "right" & Chr(34) & ">Curr</td>" & cr
            End If
            'average
            If WebMonitorColumns.Item(4) Then
                HTMLOut = HTMLOut & "<td width=49 align=" & Chr(34) & "right" & Chr(34) & ">Avg</td>" & cr
            End If
            'min
            If WebMonitorColumns.Item(5) Then
                HTMLOut = HTMLOut & "<td width=49 align=" & Chr(34) & "right" & Chr(34) & ">Min</td>" & cr
            End If
            'max
            If WebMonitorColumns.Item(6) Then
                HTMLOut = HTMLOut & "<td width=49 align=" & Chr(34) & "right" & Chr(34) & ">Max</td>" & cr
            End If
            'sent
            If WebMonitorColumns.Item(7) Then
                HTMLOut = HTMLOut & "<td width=59 align=" & Chr(34) & "right" & Chr(34) & ">Sent</td>" & cr
            End If
            'reply
            If WebMonitorColumns.Item(8) Then
                HTMLOut = HTMLOut & "<td width=59 align=" & Chr(34) & "right" & Chr(34) & ">Reply</td>" & cr
            End If
            'lost
            If WebMonitorColumns.Item(9) Then
                HTMLOut = HTMLOut & "<td width=59 align=" & Chr(34) & "right" & Chr(34) & ">Lost %</td>" & cr
            End If
            ' The header row is closed here. Its columns are those switched on in
            ' WebMonitorColumns.
            HTMLOut = HTMLOut & "</tr>" & cr
            'ping the computers
            TotalPings += 1
            'calculate uptime span
            uptimeSpan = Now - TotalUptime
            'start a ping thread for each machine in the list
            For i = 1 To PingTable.Rows.Count - 1
                ' Every loop in this handler starts at 1, so row 0 of PingTable is never pinged,
                ' evaluated or drawn. Each row's address is copied into MachineListAddress at the
                ' same index before that row's thread starts.
                PingTableRow = PingTable.Rows.Item(i)
                MachineListAddress.Item(i) = CStr(PingTableRow.Item("Address"))
                ' A new thread running pingresult is created for each machine on every tick. The
                ' handler does not wait for these threads, so the round trips read below are
                ' whatever MachineListRoundTrip holds at that moment.
                oOutputThread = New System.Threading.Thread(New ThreadStart(AddressOf pingresult))
                Try
                    With oOutputThread
                        ' The thread name carries the row index as text, for example " 3", with
                        ' the leading space that Str adds.
                        .Name = Str(i)
                        .Priority = ThreadPriority.Highest
                        ' Background threads do not keep the process running when the service
                        ' stops.
                        .IsBackground = True
                        ' If Start throws, the empty Catch swallows the error and the loop moves
                        ' on to the next machine.
                        .Start()
                    End With
                Catch ex As Exception
                End Try
            Next
            'calculate the global average round trip of all machines not excluded from deviation
            deviationHighTotal = 0
            ' The deviation totals are reset on every tick, so each tick's baseline uses only the
            ' round trips read on that tick.
            deviationHighCount = 0
            deviationHigh = 0
            ' First pass: the plain mean of every machine that replied and is not excluded. The
            ' value 999999 marks a ping with no reply throughout this handler.
            If deviationMode Then
                For i = 1 To PingTable.Rows.Count - 1 'start with first machine
                    PingTableRow = PingTable.Rows.Item(i)
                    'skip machines without a reply and machines excluded from deviation
                    If MachineListRoundTrip.Item(i) <> 999999 AndAlso PingTableRow.Item("deviationExclude") = False Then
                        ' The total is a Long, so summing many large round trips cannot overflow
                        ' an Integer.
                        deviationHighTotal += MachineListRoundTrip.Item(i)
                        deviationHighCount += 1
                    End If
                Next
            End If
            If deviationHighCount > 0 Then
                ' Int truncates the mean. Example: round trips of 20, 30, 40 and 250 give 340 / 4
                ' = 85.
                deviationHigh = Int(deviationHighTotal / deviationHighCount)
            Else
                ' The value is 0 when deviation mode is off or when no eligible machine replied.
                deviationHigh = 0
            End If
            'Calculate the average deviation - by summing up round trips not deviating from majority (outliers)
            deviationTotal = 0
            deviationCount = 0
            deviationAverage = 0
            ' Second pass: it keeps only machines whose round trip is strictly less than 100 ms
            ' away from the first mean. Example: against a mean of 85, the values 20, 30 and 40
            ' differ by 65, 55 and 45 and are kept; 250 differs by 165 and is dropped.
            If deviationMode Then
                For i = 1 To PingTable.Rows.Count - 1 'start with first machine
                    PingTableRow = PingTable.Rows.Item(i)
                    'skip machines without a reply, excluded machines and outliers
                    If MachineListRoundTrip.Item(i) <> 999999 AndAlso PingTableRow.Item("DeviationExclude") = False AndAlso Math.Abs(MachineListRoundTrip.Item(i) - deviationHigh) < 100 Then
                        deviationTotal += MachineListRoundTrip.Item(i)
                        deviationCount += 1
                    End If
                Next
            End If
            If deviationCount > 0 Then
                ' Continuing the example, 90 / 3 gives a deviation average of 30.
                deviationAverage = Int(deviationTotal / deviationCount)
            Else
                ' With no machine kept, the deviation average is 0, so the deviation values below
                ' equal the raw round trips.
                deviationAverage = 0
            End If

            'log heartbeat state changes
            If PrimaryHeartbeat Or SecondaryHeartbeat Then
                ' HeartbeatDownLogged allows one log entry per change of state. The flags tested
                ' here were last set while the heartbeat rows were processed, so a change shows up
                ' in the log on the following tick.
                If HeartbeatDownLogged = True Then
                    LogAdd(Now, "Heartbeat", "", "Responding Again")
                End If
                HeartbeatDownLogged = False
            ElseIf Not PrimaryHeartbeat And Not SecondaryHeartbeat Then
                ' The "Not Responding" entry is written once, when the first tick finds both
                ' heartbeats down.
                If HeartbeatDownLogged = False Then
                    LogAdd(Now, "Heartbeat", "", "Not Responding")
                    HeartbeatDownLogged = True
                End If
            End If
            'process the most recent ping results of each machine
            For i = 1 To PingTable.Rows.Count - 1
                ' Per-machine pass: prune the sample window, add the new sample, recompute
                ' statistics, evaluate alerts, pick colors and emit the HTML row.
                PingTableRow = PingTable.Rows.Item(i)
                'mark the average table rows that belong to the current machine
                Dim defineAvgTable(AvgTable.Rows.Count) As Boolean
                ' defineAvgTable marks the AvgTable rows that belong to this machine, matched by
                ' Name. The array has one spare element because a VB array bound is inclusive.
                For k = 0 To AvgTable.Rows.Count - 1 'for rows in average table
                    AvgTableRow = AvgTable.Rows.Item(k)
                    'check to see the avg table row is for the proper machine in the list - true/false
                    If AvgTableRow.Item("Name") = PingTableRow.Item("Name") Then
                        defineAvgTable(k) = True 'is for the current machine
                    End If
                Next
                'keep the newest samples of the averaging period and delete older ones
                lastAvgRowIndex = AvgTable.Rows.Count - 1
                avgSampleCount = 0
                ' The walk runs from the end of the table, where new samples are appended. This
                ' way the first matching rows counted are the newest ones, and only older ones get
                ' deleted.
                For k = lastAvgRowIndex To 0 Step -1
                    AvgTableRow = AvgTable.Rows.Item(k)
                    ' The window is N = AvgSamplesMax × (1000 / PingInterval) samples. Allowing
                    ' the count up to N − 2 keeps N − 1 old rows, and the row added below brings
                    ' the total to N. Example: 60 and 500 give N = 120, so 119 are kept and the
                    ' new sample makes 120.
                    If defineAvgTable(k) = True And avgSampleCount <= AvgSamplesMax * (1000 / PingInterval) - 2 Then 'less than define samples?
                        avgSampleCount += 1
                    ElseIf defineAvgTable(k) = True Then
                        ' Delete only marks the row; it stays in Rows until AcceptChanges runs.
                        AvgTableRow.Delete()
                    End If
                Next
                ' AcceptChanges removes the marked rows. Without it, the For Each below would
                ' reach deleted rows, and reading their items throws.
                AvgTable.AcceptChanges()
                'current ping for machine
                PingTableRow = PingTable.Rows.Item(i)
                'initialize local average, min, max, sent, lost counters
                currentAvg = 0 'local average
                ' The counters are restarted for each machine, because all statistics are
                ' recomputed from the whole window rather than updated step by step.
                pLatencyTotal = 0 'sum of the reply latencies used for average
                actualReply = 0 'total replies used for average
                ' currentMin starts at the no-reply value. If the window holds no replies, Min
                ' shows 999999ms and Max shows 0ms.
                currentMin = 999999 'local minumum
                currentMax = 0 'local maximum
                pLoss = 0
                actualLost = 0 'total lost pings
                pSampleCount = 0 'total samples
                'in deviation mode report the difference from the deviation average
                If deviationMode And MachineListRoundTrip.Item(i) <> 999999 And _
                PingTableRow.Item("Name") <> "Primary Heartbeat" And PingTableRow.Item("Name") <> "Secondary Heartbeat" And PingTableRow.Item("DeviationExclude") = False Then
                    ' In deviation mode, the sample becomes its distance from the group average;
                    ' for example, 250 against 30 gives 220. Heartbeat rows, excluded machines and
                    ' machines with no reply keep the raw value, so 999999 still marks a lost
                    ' ping.
                    pLatency = Math.Abs(MachineListRoundTrip.Item(i) - deviationAverage)
                Else
                    pLatency = MachineListRoundTrip.Item(i)
                End If
                'record samples only while a heartbeat responds, and always for the heartbeats themselves
                If PrimaryHeartbeat Or SecondaryHeartbeat Or _
                    PingTableRow.Item("Name") = "Primary Heartbeat" Or PingTableRow.Item("Name") = "Secondary Heartbeat" Then
                    'add most recent ping result to average table for average period
                    AvgTableRow = AvgTable.NewRow()
                    ' Samples are recorded only while a heartbeat responds, except on the
                    ' heartbeat rows themselves. When both heartbeats are down, ordinary machines
                    ' add nothing and their displayed figures stay at the last values.
                    AvgTableRow.Item("Name") = PingTableRow.Item("Name")
                    AvgTableRow.Item("Curr") = pLatency
                    AvgTableRow.Item("Date") = Now
                    ' The deviation average in force at this sample is stored next to it.
                    AvgTableRow.Item("AvgDeviation") = deviationAverage
                    AvgTable.Rows.Add(AvgTableRow)
                    AvgTableRow.AcceptChanges()
                    AvgTable.AcceptChanges()
                    'count for equations for average, min and max, sent, lost, etc..
                    For Each avgRow As DataRow In AvgTable.Rows
                        ' This scans all of AvgTable for each machine, including the row just
                        ' added. The work per tick therefore grows with the number of machines
                        ' times the total number of samples.
                        If avgRow.Item("Name") = PingTableRow.Item("Name") Then
                            pSampleCount += 1
                            ' Lost samples count toward Sent and loss, but not toward the average,
                            ' minimum or maximum.
                            If avgRow.Item("Curr") <> 999999 Then
                                actualReply += 1
                                pLatencyTotal += avgRow.Item("Curr")
                                If avgRow.Item("Curr") < currentMin Then
                                    currentMin = avgRow.Item("Curr")
                                End If
                                If avgRow.Item("Curr") > currentMax Then
                                    currentMax = avgRow.Item("Curr")
                                End If
                            Else
                                actualLost += 1
                            End If
                        End If
                    Next
                    'calculate average
                    If actualReply > 0 Then
                        ' Math.Round gives a whole number of milliseconds. Example: samples of 10,
                        ' 11 and 11 give 32 / 3 ≈ 10.67, which rounds to 11.
                        currentAvg = Math.Round(pLatencyTotal / actualReply, 0)
                    Else
                        ' When the window has no reply at all, the average itself is the no-reply
                        ' value 999999.
                        currentAvg = 999999
                    End If
                    ' The average is stored on the newest sample row as well.
                    AvgTableRow.Item("Avg") = currentAvg
                    'Calculate percent loss
                    If actualLost > 0 Then
                        ' Loss is the share of the whole window. Example: 3 lost out of 60 samples
                        ' gives 5%.
                        pLoss = ((actualLost / pSampleCount) * 100)
                    Else
                        pLoss = 0
                    End If
                    'Copy variables to web table row for reporting
                    PingTableRow.Item("Sent") = Str(actualReply + actualLost)
                    ' Sent equals the number of window samples. All values are stored as text with
                    ' Str's leading space, and "ms" is appended to the latency fields.
                    PingTableRow.Item("Reply") = Str(actualReply)
                    PingTableRow.Item("Curr") = Str(pLatency) & "ms"
                    PingTableRow.Item("Avg") = Str(currentAvg) & "ms"
                    PingTableRow.Item("Min") = Str(currentMin) & "ms"
                    PingTableRow.Item("Max") = Str(currentMax) & "ms"
                    ' Int converts the stored text back to a number. The zero-loss case gets the
                    ' fixed text "0.00%"; otherwise Str drops trailing zeros, so 5% appears as "
                    ' 5%".
                    If Int(PingTableRow.Item("Sent")) - Int(PingTableRow.Item("reply")) > 0 Then
                        PingTableRow.Item("Lost") = Str(Math.Round(pLoss, 2)) & "%"
                    Else
                        PingTableRow.Item("Lost") = "0.00%"
                    End If
                End If
                'report offline duration and check for alerting
                OfflineTimeSpan = Now - DateTime.Parse(PingTableRow.Item("OfflineSince"))
                ' Whole days count too; 1 d 2 h 3 min 4 s gives 93784.
                ComputerOfflineSeconds = OfflineTimeSpan.Days * 86400 + OfflineTimeSpan.Hours * 3600 + OfflineTimeSpan.Minutes * 60 + OfflineTimeSpan.Seconds

                'set active alert to false
                ActiveAlert = False

                'visual alert counters
                latencyVisualCount = 0
                ' For each kind of rule, the Count variable counts the machine's visual rules, and
                ' the Alert variable counts how many of them are active on this tick. Both pairs
                ' feed GetGradientColor further down.
                latencyVisualAlert = 0
                lossVisualCount = 0
                lossVisualAlert = 0
                ' runAlert is set only by a visual offline rule, and it takes precedence over
                ' every other row color.
                runAlert = False

                'process online state and alert thresholds from the alert table
                If PrimaryHeartbeat Or SecondaryHeartbeat Or _
                    PingTableRow.Item("Name") = "Primary Heartbeat" Or PingTableRow.Item("Name") = "Secondary Heartbeat" Then
                    ' The heartbeat flags are updated from their own rows here. Any row with a
                    ' reply gets OfflineSince reset to now, so after a miss the offline time
                    ' counts from the last tick that had a reply.
                    If pLatency <> 999999 Then
                        If PingTableRow.Item("Name") = "Primary Heartbeat" Then PrimaryHeartbeat = True
                        If PingTableRow.Item("Name") = "Secondary Heartbeat" Then SecondaryHeartbeat = True
                        PingTableRow.Item("OfflineSince") = Now
                    Else
                        If PingTableRow.Item("Name") = "Primary Heartbeat" Then PrimaryHeartbeat = False
                        ' While the machine is offline, Curr is overwritten with
                        ' days:hours:minutes:seconds text; for example, 5 minutes 12 seconds
                        ' appears as " 0: 0: 5: 12".
                        If PingTableRow.Item("Name") = "Secondary Heartbeat" Then SecondaryHeartbeat = False
                        'not many computers will be offline longer than a day
                        PingTableRow.Item("Curr") = Str(OfflineTimeSpan.Days) & ":" & Str(OfflineTimeSpan.Hours) & ":" & Str(OfflineTimeSpan.Minutes) & ":" & Str(OfflineTimeSpan.Seconds)
                    End If

                    'cycle through the alert table records sorted by threshold
                    'if the name of the server is the same as the name in the alert table then process
                    alertView = AlertTable.DefaultView
                    ' The sort works on the table's shared DefaultView and is ascending. A
                    ' machine's rules with lower thresholds are therefore evaluated first within a
                    ' tick.
                    alertView.Sort = "Threshold"


                    ' Each alert row is matched to this machine by Name. The type strings compared
                    ' are "offline", "latency" and "packetloss", and the action strings are
                    ' "visual", "log" and "email".
                    For a = 0 To alertView.Count - 1
                        PingTableRowAlert = alertView.Item(a)
                        If PingTableRowAlert.Item("Name") = PingTableRow.Item("Name") And PingTableRowAlert.Item("Type") = "offline" Then
                            ' Offline rules act only on a missed ping, and Threshold is in seconds
                            ' offline. Example: a threshold of 120 fires once
                            ' ComputerOfflineSeconds reaches 120.
                            If pLatency = 999999 Then
                                If PingTableRowAlert.Item("Tripped") = False And PingTableRowAlert.Item("Threshold") <= ComputerOfflineSeconds And PingTableRowAlert.Item("Action") = "visual" Then
                                    ' A visual offline rule does not set Tripped, so it recolors
                                    ' the row on every tick while the machine stays offline past
                                    ' the threshold.
                                    runAlert = True
                                End If
                                'log the offline state once the threshold is reached
                                If PingTableRowAlert.Item("Tripped") = False And PingTableRowAlert.Item("Threshold") <= ComputerOfflineSeconds And PingTableRowAlert.Item("Action") = "log" Then
                                    LogAdd(Now, PingTableRow.Item("Name"), MachineListAddress.Item(i), "Offline")
                                    ' Setting Tripped makes the log entry appear once per outage.
                                    ' It is cleared in the online branch below.
                                    PingTableRowAlert.Item("Tripped") = True
                                End If

                                If PingTableRowAlert.Item("Tripped") = False And PingTableRowAlert.Item("Threshold") <= ComputerOfflineSeconds And PingTableRowAlert.Item("Action") = "email" Then
                                    If OfflineAlertEmail Then
                                        ' SetMailInfo fills SendMailInfo for the named email
                                        ' entry. Items 6 and 7 are then overwritten with the
                                        ' alert-specific subject and body.
                                        SetMailInfo(CStr(PingTableRowAlert.Item("EmailName")))
                                        ' Item 6 is filled from the subject template and item 7
                                        ' from the body template before the mail thread starts
                                        ' with its own copy, which later alerts cannot change.
                                        SendMailInfo.Item(6) = ParseString(OfflineAlertEmailSubject, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, "", Str(PingTableRowAlert.Item("Threshold")) & " seconds", "")
                                        SendMailInfo.Item(7) = ParseString(OfflineAlertEmailBody, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, "", Str(PingTableRowAlert.Item("Threshold")) & " seconds", "")
                                        ' ParameterizedThreadStart hands the array from ToArray to
                                        ' SendMail as its single object argument.
                                        oOutputThread = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf SendMail))
                                        Try
                                            With oOutputThread
                                                .Name = Str(i) & "email"
                                                .Priority = ThreadPriority.Highest
                                                .IsBackground = True
                                                .Start(SendMailInfo.ToArray())
                                            End With
                                        Catch ex As Exception
                                        End Try
                                        ' Tripped is set only when OfflineAlertEmail is on. With
                                        ' the flag off, nothing is sent and the rule stays
                                        ' untripped.
                                        PingTableRowAlert.Item("Tripped") = True
                                    End If
                                End If
                            Else
                                'restart the over threshold time while the machine is online
                                PingTableRowAlert.Item("OverThresholdSince") = Now
                                ' If alerts cleared then change Tripped
                                If PingTableRowAlert.Item("Tripped") = True And PingTableRowAlert.Item("Action") = "log" Then
                                    'tripped reset cleared
                                    LogAdd(Now, PingTableRow.Item("Name"), MachineListAddress.Item(i), "Online")
                                    ' When the machine is back online, a tripped log rule writes
                                    ' an "Online" entry and is cleared, so the next outage will be
                                    ' logged again.
                                    PingTableRowAlert.Item("Tripped") = False
                                End If
                                ' The recovery email uses the Online templates and passes empty
                                ' strings in place of the threshold fields.
                                If PingTableRowAlert.Item("Tripped") = True And PingTableRowAlert.Item("Action") = "email" Then
                                    If OnlineAlertEmail Then
                                        SetMailInfo(CStr(PingTableRowAlert.Item("EmailName")))
                                        SendMailInfo.Item(6) = ParseString(OnlineAlertEmailSubject, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, "", "", "")
                                        SendMailInfo.Item(7) = ParseString(OnlineAlertEmailBody, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, "", "", "")
                                        oOutputThread = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf SendMail))
                                        Try
                                            With oOutputThread
                                                .Name = Str(i) & "email"
                                                .Priority = ThreadPriority.Highest
                                                .IsBackground = True
                                                .Start(SendMailInfo.ToArray())
                                            End With
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    ' Tripped is cleared whether or not OnlineAlertEmail is on, so
                                    ' a disabled recovery email is skipped rather than tried again
                                    ' on later ticks.
                                    PingTableRowAlert.Item("Tripped") = False
                                End If
                            End If

                        End If
                        ' Latency rules are evaluated only when the current ping replied. They
                        ' compare currentAvg, the window average, which in deviation mode is an
                        ' average of deviations.
                        If PingTableRowAlert.Item("Name") = PingTableRow.Item("Name") And PingTableRowAlert.Item("Type") = "latency" And pLatency <> 999999 Then
                            If PingTableRowAlert.Item("Action") = "visual" Then
                                ' Every visual latency rule of this machine adds to the Count
                                ' variable, whether or not it is active.
                                latencyVisualCount += 1
                            End If

                            ' Threshold is in milliseconds and Limit is in seconds. Example:
                            ' Threshold 200 with Limit 30 fires only after the average has stayed
                            ' at 200 ms or more for 30 seconds.
                            If currentAvg >= PingTableRowAlert.Item("Threshold") Then
                                ' OverThresholdSince is reset to now on every tick spent below the
                                ' threshold, so this span measures only the current unbroken
                                ' stretch above it.
                                OvertimeTimeSpan = Now - DateTime.Parse(PingTableRowAlert.Item("OverThresholdSince"))
                                OvertimeSeconds = OvertimeTimeSpan.Days * 86400 + OvertimeTimeSpan.Hours * 3600 + OvertimeTimeSpan.Minutes * 60 + OvertimeTimeSpan.Seconds
                                ' A visual rule is counted and re-tripped on every tick over the
                                ' limit, so the row stays colored for as long as the condition
                                ' holds.
                                If PingTableRowAlert.Item("Action") = "visual" And PingTableRowAlert.Item("Limit") <= OvertimeSeconds Then
                                    latencyVisualAlert += 1
                                    PingTableRowAlert.Item("Tripped") = True
                                End If

                                'log and email alerting
                                If PingTableRowAlert.Item("Tripped") = False And PingTableRowAlert.Item("Action") = "log" And PingTableRowAlert.Item("Limit") <= OvertimeSeconds Then
                                    ' The log rule writes one entry per crossing, because Tripped
                                    ' blocks any repeat until it is cleared.
                                    LogAdd(Now, PingTableRow.Item("Name"), MachineListAddress.Item(i), "Latency above: " & Str(PingTableRowAlert.Item("Threshold")) & "ms")
                                    PingTableRowAlert.Item("Tripped") = True
                                End If
                                ' The email rule is checked after the log rule and fires once per
                                ' crossing in the same way.
                                If PingTableRowAlert.Item("Tripped") = False And PingTableRowAlert.Item("Action") = "email" And PingTableRowAlert.Item("Limit") <= OvertimeSeconds Then
                                    If LatencyAlertEmail Then
                                        SetMailInfo(CStr(PingTableRowAlert.Item("EmailName")))
                                        ' The threshold text and the Limit seconds fill two of the
                                        ' template arguments of ParseString.
                                        SendMailInfo.Item(6) = ParseString(LatencyAlertEmailSubject, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, Str(PingTableRowAlert.Item("Threshold")) & "ms", Str(PingTableRowAlert.Item("Limit")), "")
                                        SendMailInfo.Item(7) = ParseString(LatencyAlertEmailBody, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, Str(PingTableRowAlert.Item("Threshold")) & "ms", Str(PingTableRowAlert.Item("Limit")), "")
                                        oOutputThread = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf SendMail))
                                        Try
                                            With oOutputThread
                                                .Name = Str(i) & "email"
                                                .Priority = ThreadPriority.Highest
                                                .IsBackground = True
                                                .Start(SendMailInfo.ToArray())
                                            End With
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    ' Tripped is set even when LatencyAlertEmail is off, so a
                                    ' disabled alert is not attempted again until the rule resets.
                                    PingTableRowAlert.Item("Tripped") = True
                                End If
                            Else
                                'restart the over threshold time while below the threshold
                                PingTableRowAlert.Item("OverThresholdSince") = Now
                                'Counter for Colors of alerting state
                                If currentAvg > PingTableRowAlert.Item("ResetThreshold") And PingTableRowAlert.Item("Action") = "visual" And PingTableRowAlert.Item("Tripped") = True Then
                                    ' This gives hysteresis. A tripped visual rule keeps coloring
                                    ' the row while the average stays above ResetThreshold, even
                                    ' though it is below Threshold. Example: with Threshold 200
                                    ' and ResetThreshold 150, an average of 170 keeps the color
                                    ' and 150 clears it.
                                    latencyVisualAlert += 1
                                ElseIf currentAvg <= PingTableRowAlert.Item("ResetThreshold") And PingTableRowAlert.Item("Action") = "visual" And PingTableRowAlert.Item("Tripped") = True Then
                                    'a tripped reset has been cleared, alert
                                    LogAdd(Now, PingTableRow.Item("Name"), MachineListAddress.Item(i), "Latency now below: " & Str(PingTableRowAlert.Item("Threshold")) & "ms" & " - visual")
                                    ' Clearing the visual rule writes a log entry tagged " -
                                    ' visual" and removes the row's alert color from the next tick
                                    ' on.
                                    PingTableRowAlert.Item("Tripped") = False
                                End If
                                'previous action was a tripped reset...alert and set tripped action to false to change colors
                                If PingTableRowAlert.Item("Tripped") = True And currentAvg <= PingTableRowAlert.Item("ResetThreshold") And PingTableRowAlert.Item("Action") = "email" Then
                                    ' The reset email goes out only once the average has fallen to
                                    ' ResetThreshold or lower, not merely below Threshold.
                                    If LatencyAlertOKEmail Then
                                        SetMailInfo(CStr(PingTableRowAlert.Item("EmailName")))
                                        SendMailInfo.Item(6) = ParseString(LatencyAlertEmailResetSubject, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, Str(PingTableRowAlert.Item("ResetThreshold")) & "ms", "", "")
                                        SendMailInfo.Item(7) = ParseString(LatencyAlertEmailResetBody, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, Str(PingTableRowAlert.Item("ResetThreshold")) & "ms", "", "")
                                        oOutputThread = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf SendMail))
                                        Try
                                            With oOutputThread
                                                .Name = Str(i) & "email"
                                                .Priority = ThreadPriority.Highest
                                                .IsBackground = True
                                                .Start(SendMailInfo.ToArray())
                                            End With
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    'change tripped for update in gui color
                                    PingTableRowAlert.Item("Tripped") = False
                                End If
                            End If
                        End If

                        'set visual alerting colors by recording different visual alert levels from list of computers
                        If PingTableRowAlert.Item("Name") = PingTableRow.Item("Name") And PingTableRowAlert.Item("Type") = "packetloss" And pLatency <> 999999 Then

                            ' Packet-loss rules mirror the latency rules. They use pLoss, the
                            ' percentage lost over the whole window, and they also need the
                            ' current ping to have replied.
                            If PingTableRowAlert.Item("Action") = "visual" Then
                                lossVisualCount += 1
                            End If
                            'if packet lost is over the limit

                            If pLoss >= PingTableRowAlert.Item("Threshold") Then
                                ' The time over the limit is measured the same way, from the loss
                                ' rule's own OverThresholdSince.
                                OvertimeTimeSpanLoss = Now - DateTime.Parse(PingTableRowAlert.Item("OverThresholdSince"))
                                OvertimeSecondsLoss = OvertimeTimeSpanLoss.Days * 86400 + OvertimeTimeSpanLoss.Hours * 3600 + OvertimeTimeSpanLoss.Minutes * 60 + OvertimeTimeSpanLoss.Seconds
                                'if limit is reached and an alert has not been sent for the packet loss over threshold
                                If PingTableRowAlert.Item("Action") = "visual" And PingTableRowAlert.Item("Limit") <= OvertimeSecondsLoss Then
                                    ' A visual loss rule is counted and re-tripped on every tick
                                    ' over its limit.
                                    lossVisualAlert += 1
                                    PingTableRowAlert.Item("Tripped") = True
                                End If

                                'log and email alerting
                                If PingTableRowAlert.Item("Tripped") = False And PingTableRowAlert.Item("Action") = "log" And PingTableRowAlert.Item("Limit") <= OvertimeSecondsLoss Then
                                    ' The log rule writes one "Loss above" entry per crossing.
                                    LogAdd(Now, PingTableRow.Item("Name"), MachineListAddress.Item(i), "Loss above: " & Str(PingTableRowAlert.Item("Threshold")) & "%")
                                    PingTableRowAlert.Item("Tripped") = True
                                End If

                                ' The email rule fires once per crossing, provided LossAlertEmail
                                ' is on.
                                If PingTableRowAlert.Item("Tripped") = False And PingTableRowAlert.Item("Action") = "email" And PingTableRowAlert.Item("Limit") <= OvertimeSecondsLoss Then
                                    If LossAlertEmail Then
                                        SetMailInfo(CStr(PingTableRowAlert.Item("EmailName")))
                                        ' The last template argument carries the current loss
                                        ' rounded to two decimals.
                                        SendMailInfo.Item(6) = ParseString(LossAlertEmailSubject, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, Str(PingTableRowAlert.Item("Threshold")) & "%", Str(PingTableRowAlert.Item("Limit")), Str(Math.Round(pLoss, 2)) & "%")
                                        SendMailInfo.Item(7) = ParseString(LossAlertEmailBody, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, Str(PingTableRowAlert.Item("Threshold")) & "%", Str(PingTableRowAlert.Item("Limit")), Str(Math.Round(pLoss, 2)) & "%")
                                        oOutputThread = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf SendMail))
                                        Try
                                            With oOutputThread
                                                .Name = Str(i) & "email"
                                                .Priority = ThreadPriority.Highest
                                                .IsBackground = True
                                                .Start(SendMailInfo.ToArray())
                                            End With
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    ' Tripped is set even when LossAlertEmail is off.
                                    PingTableRowAlert.Item("Tripped") = True
                                End If
                            Else
                                'restart the over threshold time while below the threshold
                                PingTableRowAlert.Item("OverThresholdSince") = Now
                                'Counter for Colors of alerting state
                                If pLoss > PingTableRowAlert.Item("ResetThreshold") And PingTableRowAlert.Item("Action") = "visual" And PingTableRowAlert.Item("Tripped") = True Then
                                    ' Loss hysteresis works like latency. Example: with Threshold
                                    ' 10 and ResetThreshold 5, a loss of 7% keeps the color and 5%
                                    ' clears it.
                                    lossVisualAlert += 1
                                ElseIf pLoss <= PingTableRowAlert.Item("ResetThreshold") And PingTableRowAlert.Item("Action") = "visual" And PingTableRowAlert.Item("Tripped") Then
                                    ' Unlike the latency case, clearing a visual loss rule writes
                                    ' no log entry.
                                    PingTableRowAlert.Item("Tripped") = False
                                End If

                                If PingTableRowAlert.Item("Tripped") = True And pLoss <= PingTableRowAlert.Item("ResetThreshold") And PingTableRowAlert.Item("Action") = "log" Then
                                    'loss went back below the reset threshold
                                    LogAdd(Now, PingTableRow.Item("Name"), MachineListAddress.Item(i), "Loss now below: " & Str(PingTableRowAlert.Item("Threshold")) & "%")
                                    ' A tripped log rule clears with a "Loss now below" entry once
                                    ' the loss reaches ResetThreshold.
                                    PingTableRowAlert.Item("Tripped") = False
                                End If
                                'send reset email when the reset threshold is reached
                                If PingTableRowAlert.Item("Tripped") = True And pLoss <= PingTableRowAlert.Item("ResetThreshold") And PingTableRowAlert.Item("Action") = "email" Then
                                    ' The recovery email gets the ResetThreshold and the current
                                    ' loss, but an empty limit argument.
                                    If LossAlertOKEmail Then
                                        'send alert that loss over has gone below Loss limit
                                        SetMailInfo(CStr(PingTableRowAlert.Item("EmailName")))
                                        SendMailInfo.Item(6) = ParseString(LossAlertEmailResetSubject, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, Str(PingTableRowAlert.Item("ResetThreshold")) & "%", "", Str(Math.Round(pLoss, 2)) & "%")
                                        SendMailInfo.Item(7) = ParseString(LossAlertEmailResetBody, CStr(PingTableRow.Item("Name")), MachineListAddress.Item(i), Now, Str(PingTableRowAlert.Item("ResetThreshold")) & "%", "", Str(Math.Round(pLoss, 2)) & "%")
                                        oOutputThread = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf SendMail))
                                        Try
                                            With oOutputThread
                                                .Name = Str(i) & "email"
                                                .Priority = ThreadPriority.Highest
                                                .IsBackground = True
                                                .Start(SendMailInfo.ToArray())
                                            End With
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    ' Tripped is cleared even when LossAlertOKEmail is off.
                                    PingTableRowAlert.Item("Tripped") = False
                                End If
                            End If
                        End If
                    Next
                End If
                ' The row color is chosen in order of precedence: visual offline, then latency and
                ' loss together, then latency alone, then loss alone, then the normal or heartbeat
                ' colors. When both heartbeats are down, the global-offline branch below is used
                ' instead.
                If PrimaryHeartbeat Or SecondaryHeartbeat Then
                    If runAlert Then
                        ' A visual offline alert uses the fixed offline colors, whatever the
                        ' latency or loss state.
                        backgroundColor = "rgb(" & Str(GetColor("offlinerow").r) & "," & Str(GetColor("offlinerow").g) & "," & Str(GetColor("offlinerow").b) & ")"
                        foreColor = "rgb(" & Str(GetColor("offlinetext").r) & "," & Str(GetColor("offlinetext").g) & "," & Str(GetColor("offlinetext").b) & ")"
                    ElseIf latencyVisualAlert > 0 And lossVisualAlert > 0 Then
                        'blend the latency and loss alert colors
                        backgroundColor = "rgb(" & Str(GetGradientColor(GetGradientColor(GetColor("latency1row"), GetColor("latency2row"), latencyVisualCount, latencyVisualAlert), GetGradientColor(GetColor("loss1row"), GetColor("loss2row"), lossVisualCount, lossVisualAlert), 3, 2).r) & _
                        "," & Str(GetGradientColor(GetGradientColor(GetColor("latency1row"), GetColor("latency2row"), latencyVisualCount, latencyVisualAlert), GetGradientColor(GetColor("loss1row"), GetColor("loss2row"), lossVisualCount, lossVisualAlert), 3, 2).g) & _
                        "," & Str(GetGradientColor(GetGradientColor(GetColor("latency1row"), GetColor("latency2row"), latencyVisualCount, latencyVisualAlert), GetGradientColor(GetColor("loss1row"), GetColor("loss2row"), lossVisualCount, lossVisualAlert), 3, 2).b) & ")"
                        ' The foreground blends the text color keys the same way: each kind's
                        ' gradient comes from its Count and Alert variables, and the two results
                        ' are combined through GetGradientColor with the fixed arguments 3 and 2.
                        foreColor = "rgb(" & Str(GetGradientColor(GetGradientColor(GetColor("latency1text"), GetColor("latency2text"), latencyVisualCount, latencyVisualAlert), GetGradientColor(GetColor("loss1text"), GetColor("loss2text"), lossVisualCount, lossVisualAlert), 3, 2).r) & _
                        "," & Str(GetGradientColor(GetGradientColor(GetColor("latency1text"), GetColor("latency2text"), latencyVisualCount, latencyVisualAlert), GetGradientColor(GetColor("loss1text"), GetColor("loss2text"), lossVisualCount, lossVisualAlert), 3, 2).g) & _
                        "," & Str(GetGradientColor(GetGradientColor(GetColor("latency1text"), GetColor("latency2text"), latencyVisualCount, latencyVisualAlert), GetGradientColor(GetColor("loss1text"), GetColor("loss2text"), lossVisualCount, lossVisualAlert), 3, 2).b) & ")"
                    ElseIf latencyVisualAlert > 0 Then
                        'latency alert color by alert level
                        backgroundColor = "rgb(" & Str(GetGradientColor(GetColor("latency1row"), GetColor("latency2row"), latencyVisualCount, latencyVisualAlert).r) & _
                        "," & Str(GetGradientColor(GetColor("latency1row"), GetColor("latency2row"), latencyVisualCount, latencyVisualAlert).g) & _
                        "," & Str(GetGradientColor(GetColor("latency1row"), GetColor("latency2row"), latencyVisualCount, latencyVisualAlert).b) & ")"
                        ' With only latency rules active, the colors come from the latency
                        ' gradient, using the latency Count and Alert variables.
                        foreColor = "rgb(" & Str(GetGradientColor(GetColor("latency1text"), GetColor("latency2text"), latencyVisualCount, latencyVisualAlert).r) & _
                        "," & Str(GetGradientColor(GetColor("latency1text"), GetColor("latency2text"), latencyVisualCount, latencyVisualAlert).g) & _
                        "," & Str(GetGradientColor(GetColor("latency1text"), GetColor("latency2text"), latencyVisualCount, latencyVisualAlert).b) & ")"
                    ElseIf lossVisualAlert > 0 Then
                        'loss alert color by alert level
                        backgroundColor = "rgb(" & Str(GetGradientColor(GetColor("loss1row"), GetColor("loss2row"), lossVisualCount, lossVisualAlert).r) & _
                        "," & Str(GetGradientColor(GetColor("loss1row"), GetColor("loss2row"), lossVisualCount, lossVisualAlert).g) & _
                        "," & Str(GetGradientColor(GetColor("loss1row"), GetColor("loss2row"), lossVisualCount, lossVisualAlert).b) & ")"
                        ' With only loss rules active, the colors come from the loss gradient in
                        ' the same way.
                        foreColor = "rgb(" & Str(GetGradientColor(GetColor("loss1text"), GetColor("loss2text"), lossVisualCount, lossVisualAlert).r) & _
                        "," & Str(GetGradientColor(GetColor("loss1text"), GetColor("loss2text"), lossVisualCount, lossVisualAlert).g) & _
                        "," & Str(GetGradientColor(GetColor("loss1text"), GetColor("loss2text"), lossVisualCount, lossVisualAlert).b) & ")"
                    ElseIf PingTableRow.Item("Name") <> "Primary Heartbeat" And PingTableRow.Item("Name") <> "Secondary Heartbeat" Then
                        ' Ordinary machines with no active alert get the normal row colors.
                        backgroundColor = "rgb(" & Str(GetColor("normalrow").r) & "," & Str(GetColor("normalrow").g) & "," & Str(GetColor("normalrow").b) & ")"
                        foreColor = "rgb(" & Str(GetColor("normaltext").r) & "," & Str(GetColor("normaltext").g) & "," & Str(GetColor("normaltext").b) & ")"
                    Else
                        ' Heartbeat rows with no active alert keep their own heartbeat colors.
                        backgroundColor = "rgb(" & Str(GetColor("heartbeatrow").r) & "," & Str(GetColor("heartbeatrow").g) & "," & Str(GetColor("heartbeatrow").b) & ")"
                        foreColor = "rgb(" & Str(GetColor("heartbeattext").r) & "," & Str(GetColor("heartbeattext").g) & "," & Str(GetColor("heartbeattext").b) & ")"
                    End If
                Else
                    ' With no heartbeat responding, ordinary machines are drawn in the
                    ' global-offline colors, and the heartbeat rows themselves in the offline
                    ' colors.
                    If PingTableRow.Item("Name") <> "Primary Heartbeat" And PingTableRow.Item("Name") <> "Secondary Heartbeat" Then
                        backgroundColor = "rgb(" & Str(GetColor("heartbeatofflineglobalrow").r) & "," & Str(GetColor("heartbeatofflineglobalrow").g) & "," & Str(GetColor("heartbeatofflineglobalrow").b) & ")"
                        foreColor = "rgb(" & Str(GetColor("heartbeatofflineglobaltext").r) & "," & Str(GetColor("heartbeatofflineglobaltext").g) & "," & Str(GetColor("heartbeatofflineglobaltext").b) & ")"
                    Else
                        backgroundColor = "rgb(" & Str(GetColor("offlinerow").r) & "," & Str(GetColor("offlinerow").g) & "," & Str(GetColor("offlinerow").b) & ")"
                        foreColor = "rgb(" & Str(GetColor("offlinetext").r) & "," & Str(GetColor("offlinetext").g) & "," & Str(GetColor("offlinetext").b) & ")"
                    End If
                End If

                'add a row to the data grid
                HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "color:" & foreColor & ";background-color:" & backgroundColor & Chr(34) & ">" & cr

                ' The data cells are emitted with the same WebMonitorColumns indexes, in the same
                ' order, as the header cells.
                If WebMonitorColumns.Item(0) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "left" & Chr(34) & ">" & PingTableRow.Item("Name") & "</td>" & cr
                End If
                'address
                If WebMonitorColumns.Item(1) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "left" & Chr(34) & ">" & PingTableRow.Item("Address") & "</td>" & cr
                End If
                'IP
                If WebMonitorColumns.Item(2) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "left" & Chr(34) & ">" & PingTableRow.Item("IP") & "</td>" & cr
                End If
                'current
                If WebMonitorColumns.Item(3) Then
                    ' Curr holds either a latency such as " 12ms" or, while the machine is
                    ' offline, the duration text set above.
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "right" & Chr(34) & ">" & PingTableRow.Item("Curr") & "</td>" & cr
                End If
                'average
                If WebMonitorColumns.Item(4) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "right" & Chr(34) & ">" & PingTableRow.Item("Avg") & "</td>" & cr
                End If
                'min
                If WebMonitorColumns.Item(5) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "right" & Chr(34) & ">" & PingTableRow.Item("Min") & "</td>" & cr
                End If
                'max
                If WebMonitorColumns.Item(6) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "right" & Chr(34) & ">" & PingTableRow.Item("Max") & "</td>" & cr
                End If
                'sent
                If WebMonitorColumns.Item(7) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "right" & Chr(34) & ">" & PingTableRow.Item("Sent") & "</td>" & cr
                End If
                'reply
                If WebMonitorColumns.Item(8) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "right" & Chr(34) & ">" & PingTableRow.Item("Reply") & "</td>" & cr
                End If
                'lost
                If WebMonitorColumns.Item(9) Then
                    HTMLOut = HTMLOut & "<td align=" & Chr(34) & "right" & Chr(34) & ">" & PingTableRow.Item("Lost") & "</td>" & cr
                End If
                ' The machine's row is closed here, after its last selected column.
                HTMLOut = HTMLOut & "</tr>" & cr
            Next
            'add graph to the screen if enabled
            If WebMonitorGraph Then
                ' The graph row spans WebMonitorColumnCount columns and uses WebMonitorFileName as
                ' the image source, so that count must match the number of selected columns.
                backgroundColor = "rgb(" & Str(GetColor("normalrow").r) & "," & Str(GetColor("normalrow").g) & "," & Str(GetColor("normalrow").b) & ")"
                HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "background-color:" & backgroundColor & Chr(34) & "><td colspan=" & Str(WebMonitorColumnCount) & "><img border=0 src=" & Chr(34) & WebMonitorFileName & Chr(34) & "width=" & Chr(34) & "100%" & Chr(34) & "></td></tr>" & cr
            End If
            ' The results table ends here; the status table that follows is built independently of
            ' the column selection.
            HTMLOut = HTMLOut & "</table><br>" & cr
            'end ping results table
            'start uptime table
            HTMLOut = HTMLOut & "<table bordercolor = " & Chr(34) & "#323232" & Chr(34) & "  Border =0 CELLSPACING=1 CELLPADDING=0 style=" & Chr(34) & "font-family:" & Chr(39) & "Segoe UI" & Chr(39) & ",Arial,Helvetica;font-size:11px;background-color:black" & Chr(34) & ">" & cr
            ' backgroundColor is whatever was last assigned: the normal row color when the graph
            ' is on, otherwise the color of the last machine row.
            HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "color:white;background-color:" & backgroundColor & Chr(34) & ">" & cr
            HTMLOut = HTMLOut & "<td width=90 align=" & Chr(34) & "left" & Chr(34) & ">Last updated:</td>" & cr
            ' Now.ToString formats the time in the service's current culture.
            HTMLOut = HTMLOut & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & " width=150 align=" & Chr(34) & "left" & Chr(34) & ">" & Now.ToString & "</td><td width=115 align=" & Chr(34) & "left" & Chr(34) & ">Ping Interval:</td>" & cr
            HTMLOut = HTMLOut & "<td width=150 align=" & Chr(34) & "left" & Chr(34) & "style=" & Chr(34) & "color:yellow" & Chr(34) & ">" & Str(PingInterval) & " ms</td>" & cr
            HTMLOut = HTMLOut & "</tr>" & cr
            HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "color:white;background-color:black" & Chr(34) & ">" & cr
            HTMLOut = HTMLOut & "<td>Total Uptime:</td>" & cr
            ' The uptime parts come from the span since TotalUptime. Days is not capped, so long
            ' runs show their full count.
            HTMLOut = HTMLOut & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & ">" & Str(uptimeSpan.Days) & "days:" & Str(uptimeSpan.Hours) & "hrs:" & Str(uptimeSpan.Minutes) & "min:" & Str(uptimeSpan.Seconds) & "sec" & "</td><td>Averaging Period:</td>" & cr
            ' AvgSamplesMax is shown as the averaging period in seconds.
            HTMLOut = HTMLOut & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & ">" & Str(AvgSamplesMax) & " seconds</td>" & cr
            HTMLOut = HTMLOut & "</tr>" & cr
            HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "color:white;background-color::black" & Chr(34) & ">" & cr
            HTMLOut = HTMLOut & "<td>Total Pings Sent:</td>" & cr
            ' TotalPings goes up once per tick, so this shows rounds of pings rather than the
            ' number of individual pings.
            HTMLOut = HTMLOut & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & ">" & Str(TotalPings) & "</td><td>Web Refresh Interval:</td>" & cr
            HTMLOut = HTMLOut & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & ">" & Str(WebMonitorPageInterval) & " seconds</td>" & cr
            HTMLOut = HTMLOut & "</tr>" & cr
            HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "color:white;background-color::black" & Chr(34) & ">" & cr
            HTMLOut = HTMLOut & "<td>Host Name:</td>" & cr
            HTMLOut = HTMLOut & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & ">" & Environment.MachineName & "</td>" & cr
            ' A Graph Focus cell is added only when the graph is on and currentRowIndex points
            ' past row 0. Otherwise the row is closed right after the host name.
            If currentRowIndex > 0 And WebMonitorGraph Then
                PingTableRow = PingTable.Rows.Item(currentRowIndex)
                HTMLOut = HTMLOut & "<td>Graph Focus:</td>" & cr & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & ">" & PingTableRow.Item("Name") & "</td>" & cr & "</tr>" & cr
            Else
                HTMLOut = HTMLOut & "</tr>"
            End If
            'license expiry
            sLicenseExpires = LicenseDateLimit - Now
            ' Year 1 is the default DateTime value. The code treats it as having no expiry, and
            ' the page shows "Never".
            If LicenseDateLimit.Year <> 1 Then
                HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "color:white;background-color:black" & Chr(34) & ">" & cr
                HTMLOut = HTMLOut & "<td>License Expires:</td>" & cr
                ' After expiry, the span is negative, so each part is shown with a minus sign.
                HTMLOut = HTMLOut & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & ">" & Str(sLicenseExpires.Days) & "days:" & Str(sLicenseExpires.Hours) & "hrs:" & Str(sLicenseExpires.Minutes) & "min:" & Str(sLicenseExpires.Seconds) & "sec</td></tr>" & cr
            Else
                HTMLOut = HTMLOut & "<tr style=" & Chr(34) & "color:white;background-color:black" & Chr(34) & ">" & cr
                HTMLOut = HTMLOut & "<td>License Expires:</td>" & cr
                HTMLOut = HTMLOut & "<td style=" & Chr(34) & "color:yellow" & Chr(34) & ">Never</td></tr>" & cr
            End If
            HTMLOut = HTMLOut & "</table>"

            ' export webmonitor file here
            'write out when the export interval has passed since the last output
            WebMonitorTimeSpan = Now - WebMonitorLastExported
            ' Whole days count here too, in a Long: before the first export the span runs from year 1.
            Dim WebMonitorExport As Long = WebMonitorTimeSpan.Days * 86400L + WebMonitorTimeSpan.Hours * 3600 + WebMonitorTimeSpan.Minutes * 60 + WebMonitorTimeSpan.Seconds
            ' Export requires all three: the interval in seconds has passed, WebMonitor is on, and
            ' a heartbeat responds. Example: with an interval of 60 and the last export 75 seconds
            ' ago, 60 ≤ 75, so the page is exported.
            If WebMonitorInterval <= WebMonitorExport And WebMonitor And (PrimaryHeartbeat Or SecondaryHeartbeat) Then
                'output the web ping table HTML
                WebMonitorOutputStr = HTMLOut
                webmonitorExporterThread = New System.Threading.Thread(AddressOf WriteWebMonitor)
                Try
                    OutputErr("WriteWebMonitor Subroutine Begin: HTML and Graph")
                    With webmonitorExporterThread
                        .Name = "WebMonitor"
                        .Priority = ThreadPriority.Highest
                        .IsBackground = True
                        .Start()
                    End With
                Catch ex As Exception
                    ' A failed thread start is logged, but the export time below is still updated,
                    ' so the next attempt waits a full interval.
                    OutputErr("PingTimer Subroutine WebExporter Thread Error: " & ex.Message)
                End Try
                'remember the time of the last export
                WebMonitorLastExported = Now
            End If
            ' Once the license date has passed, the timer is stopped, so no further ticks run. The
            ' rest of this tick still completes.
            If LicenseDateLimit.Year <> 1 Then
                licenseTimeRemaining = LicenseDateLimit - Now
                If licenseTimeRemaining.TotalSeconds < 0 Then
                    PingTimer.Stop()
                End If
            End If
            OutputErr("PingTimer Subroutine Complete")
        Catch ex As Exception
            ' Any error from this tick is logged with Err's location and message, and the timer
            ' keeps running for the next tick.
            OutputErr("PingTimer Subroutine Error Line: " & Err.Erl & " Description: " & Err.GetException.Message)
        End Try
    End Sub
#End Region

End Class
