' Loads devices, email accounts, alert rules, colours and display options from the XML file at
' MachinesXMLpath into shared tables and fields, then starts pinging. initTable rebuilds
' PingTable, EmailTable and AlertTable, each with a caption row at index 0, and reads the file
' once. It then calls DrawDataGrid, which reads the same file again for options and the timer
' interval, and starts one background thread per device row. Each thread runs pingresult once: it
' finds its device from the thread name, which is the row index, and writes the round trip into
' MachineListRoundTrip at that index. Decrypt turns Base64 text from the file into a UTF-8 string
' for passwords and email texts.
Imports System.Data 'Required for Data Tables
Imports System.Threading 'Required for the ping launching in background threads
Imports Microsoft.VisualBasic ' Required for Int()
Imports System.Xml ' Required for xml processing
Imports System.Net 'Required for internal ping functions
Imports System.Net.NetworkInformation 'Required for internal ping functions
Imports System.ServiceProcess

Partial Public Class RalraDor
    Inherits System.ServiceProcess.ServiceBase

    'Declarations - These are the variables shared by the other modules

    'Init Table Module
    'This module initializes the ping table.
    'It reads the device list from the configuration files and sets up the table
    '       and obtains initial settings from the config files
    Public Sub initTable()
        ' Any exception here ends the whole routine. The remaining elements are not read, and
        ' DrawDataGrid, the ping threads and the timer are not started; only a log line is
        ' written.
        Try
            OutputErr("InitTable Subroutine Begin")

            ' Holds the last device name read, so alert rules that follow a device in the file are
            ' labelled with that device.
            Dim oldmachineName As String
            ' machineName is reused as a scratch holder for every text value read below, not just
            ' device names.
            Dim machineName As String = ""

            'Next the device list is read from the system configuration xml file
            'and each device is added to the PingTable

            PingTable.Clear()
            ' Row 0 of each table holds column captions rather than data. Configured entries
            ' therefore start at index 1, and that index is what the ping arrays and thread names
            ' use.
            PingTableRow = PingTable.NewRow
            PingTableRow("Name") = "Name"
            PingTableRow("Address") = "Address"
            PingTableRow("IP") = "IP"
            PingTableRow("Curr") = "Curr"
            PingTableRow("Avg") = "Avg"
            PingTableRow("Min") = "Min"
            PingTableRow("Max") = "Max"
            PingTableRow("Sent") = "Sent"
            PingTableRow("Reply") = "Reply"
            PingTableRow("Lost") = "Lost %"
            PingTable.Rows.Add(PingTableRow)

            EmailTable.Clear()
            EmailTableRow = EmailTable.NewRow
            EmailTableRow("EmailName") = "Account Description"
            EmailTableRow("EmailFrom") = "Email From"
            EmailTableRow("EmailTo") = "Email To"
            EmailTableRow("EmailServer") = "SMTP Server"
            EmailTable.Rows.Add(EmailTableRow)

            AlertTable.Clear()
            AlertTableRow = AlertTable.NewRow
            AlertTableRow("Name") = "Alert Description"
            AlertTableRow("Type") = "Type"
            AlertTableRow("Action") = "Action"
            AlertTableRow("Threshold") = "Threshold"
            AlertTableRow("ResetThreshold") = "ResetThreshold"
            AlertTableRow("Limit") = "Limit"
            AlertTableRow("EmailName") = "Email Account Descr"
            AlertTable.Rows.Add(AlertTableRow)

            'Declare Temp Variable
            Dim ElementValue As String
            ' Starts empty, so alert rules that appear before any device name get an empty Name.
            oldmachineName = ""
            ' The file is read as a flat stream of nodes and only element names matter, not
            ' nesting. Each record is built from consecutive elements and committed when its last
            ' expected element appears.
            Using MachinesXMLreader As XmlReader = XmlReader.Create(MachinesXMLpath)
                While MachinesXMLreader.Read
                    ' The name is checked on every node the reader visits. ReadString returns the
                    ' element's text and leaves the reader on its end tag.
                    Dim Elementname As String = (MachinesXMLreader.Name)
                    ' A "name" element begins a new device row, but the row is not added to the
                    ' table until its "deviationexclude" element is read.
                    If Elementname = "name" Then
                        machineName = MachinesXMLreader.ReadString
                        PingTableRow = PingTable.NewRow
                        PingTableRow("Name") = machineName
                        oldmachineName = machineName
                    ElseIf Elementname = "address" Then
                        machineName = MachinesXMLreader.ReadString
                        PingTableRow("Address") = machineName
                        ' OfflineSince starts at load time, and the Sent and Reply counters start
                        ' at zero as strings.
                        PingTableRow("OfflineSince") = Now
                        PingTableRow("Sent") = "0"
                        PingTableRow("Reply") = "0"
                        'Setup Ping Result Array
                        MachineListAddress(PingTable.Rows.Count) = machineName
                        ' 999999 is the value the code uses for no reply, so the device counts as
                        ' unreachable until a ping succeeds.
                        MachineListRoundTrip(PingTable.Rows.Count) = 999999
                        'Resolve IP Address from Hostname
                        PingTableRow("IP") = GetIPfromHostname(machineName)
                    ElseIf Elementname = "deviationexclude" Then
                        machineName = MachinesXMLreader.ReadString
                        PingTableRow("DeviationExclude") = machineName
                        ' Committing the row here makes deviationexclude the required last element
                        ' of each device record.
                        PingTable.Rows.Add(PingTableRow)
                    ElseIf Elementname = "colorname" Then
                        ' Colour rows are committed on colorblue, so each colour needs name, red,
                        ' green and blue in that order.
                        ColorTableRow = ColorTable.NewRow
                        ColorTableRow("Name") = MachinesXMLreader.ReadString
                    ElseIf Elementname = "colorred" Then
                        ' Int on the text truncates a decimal, so "12.7" becomes 12; non-numeric
                        ' text throws and ends the whole load.
                        ColorTableRow("Red") = Int(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "colorgreen" Then
                        ColorTableRow("Green") = Int(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "colorblue" Then
                        ColorTableRow("Blue") = Int(MachinesXMLreader.ReadString)
                        ColorTable.Rows.Add(ColorTableRow)
                    ElseIf Elementname = "emailname" Then
                        machineName = MachinesXMLreader.ReadString
                        ' Email records start at emailname and are committed at emailsmtpport.
                        ' Each field is also copied into SendMailInfo, so after the loop those
                        ' slots hold the values of the last account read.
                        EmailTableRow = EmailTable.NewRow
                        EmailTableRow("EmailName") = machineName
                    ElseIf Elementname = "emailfrom" Then
                        machineName = MachinesXMLreader.ReadString
                        EmailTableRow("EmailFrom") = machineName
                        SendMailInfo(0) = machineName
                    ElseIf Elementname = "emailto" Then
                        machineName = MachinesXMLreader.ReadString
                        EmailTableRow("EmailTo") = machineName
                        SendMailInfo(1) = machineName
                    ElseIf Elementname = "emailserver" Then
                        machineName = MachinesXMLreader.ReadString
                        EmailTableRow("EmailServer") = machineName
                        SendMailInfo(2) = machineName
                    ElseIf Elementname = "emailpassword" Then
                        machineName = MachinesXMLreader.ReadString
                        ' The row stores the text decoded through Decrypt; malformed Base64 throws
                        ' and ends the load.
                        EmailTableRow("EmailPassword") = Decrypt(machineName)
                        SendMailInfo(4) = machineName
                    ElseIf Elementname = "emailusername" Then
                        machineName = MachinesXMLreader.ReadString
                        EmailTableRow("EmailUserName") = machineName
                        ' SendMailInfo slots do not follow file order: username goes to 3 and
                        ' password to 4, between server at 2 and port at 5.
                        SendMailInfo(3) = machineName
                    ElseIf Elementname = "emailsmtpport" Then
                        machineName = MachinesXMLreader.ReadString
                        EmailTableRow("EmailSMTPPort") = machineName
                        ' The account row is added here, so emailsmtpport must be the last element
                        ' of each account.
                        EmailTable.Rows.Add(EmailTableRow)
                        SendMailInfo(5) = machineName
                    ElseIf Elementname = "alerttype" Then
                        ' An alert rule starts at alerttype and takes the most recent device name
                        ' as its Name.
                        AlertTableRow = AlertTable.NewRow
                        AlertTableRow("Name") = oldmachineName
                        AlertTableRow("Type") = MachinesXMLreader.ReadString
                    ElseIf Elementname = "alertaction" Then
                        AlertTableRow("Action") = MachinesXMLreader.ReadString
                    ElseIf Elementname = "alertthreshold" Then
                        AlertTableRow("Threshold") = MachinesXMLreader.ReadString
                    ElseIf Elementname = "alertresetthreshold" Then
                        AlertTableRow("ResetThreshold") = MachinesXMLreader.ReadString
                    ElseIf Elementname = "alertlimit" Then
                        AlertTableRow("Limit") = MachinesXMLreader.ReadString
                    ElseIf Elementname = "alertemailname" Then
                        AlertTableRow("EmailName") = MachinesXMLreader.ReadString
                    ElseIf Elementname = "alertid" Then
                        AlertTableRow("ID") = MachinesXMLreader.ReadString
                        ' OverThresholdSince starts at load time and Tripped at False, so every
                        ' alert starts untripped after each load.
                        AlertTableRow("OverThresholdSince") = Now
                        AlertTableRow("Tripped") = False
                        ' A new row is made per rule, so any alert field not given between
                        ' alerttype and alertid stays empty.
                        AlertTable.Rows.Add(AlertTableRow)
                    ElseIf Elementname = "devmode" Then
                        ElementValue = MachinesXMLreader.ReadString
                        ' Only the exact lowercase text "true" turns the flag on; "True", "1" or
                        ' an empty element leave it off.
                        If ElementValue = "true" Then
                            Devmode = True
                        Else
                            Devmode = False
                        End If
                    End If
                End While
            End Using

            'Next the configuration settings are loaded.
            DrawDataGrid()

            'Finally the Ping threads are initiated, one for each device.
            'The pings are then repeated by the timer in the timer event handler.
            For z = 1 To PingTable.Rows.Count - 1
                ' One thread per device row; z starts at 1 to skip the caption row. For example,
                ' three devices give Rows.Count 4 and threads for z = 1, 2, 3. oOutputThread is
                ' reused, so only the last thread stays referenced here.
                oOutputThread = New Thread(AddressOf pingresult)
                ' A failure starting one thread is ignored, so the remaining devices still get
                ' their threads.
                Try
                    With oOutputThread
                        ' Str adds a leading space for positive numbers, so thread 1 is named "
                        ' 1". pingresult turns the name back into the index with Int, which
                        ' accepts the space.
                        .Name = Str(z)
                        .Priority = System.Threading.ThreadPriority.Highest
                        ' Background threads do not keep the process alive when the service stops.
                        .IsBackground = True
                        .Start()
                    End With
                Catch ex As System.Exception
                End Try
            Next

            'Start the timer
            PingTimer.Enabled = True
            ' Logged only when every step above finished without an exception.
            OutputErr("InitTable Subroutine Complete")

        Catch ex As System.Exception
            ' Err.GetException returns the exception caught here, so the log shows the first
            ' failure's message.
            OutputErr("InitTable Subroutine Error: " & Err.GetException.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only reverses Base64: it decodes the text to bytes and reads them as UTF-8. "" returns "",
    ''' and text that is not valid Base64 throws FormatException to the caller. It has no declared
    ''' return type, so it returns Object holding the String.
    ''' </summary>
    Public Function Decrypt(ByVal CypherText As String)
        Dim Decoding As New System.Text.UTF8Encoding
        Return Decoding.GetString(System.Convert.FromBase64String(CypherText))
    End Function

    'Ping Execution Module
    'This module uses the .net framework to ping a machine.

    Private Sub pingresult()
        ' t defaults to 0. If the thread name cannot be parsed, the catch writes the no-reply
        ' value into slot 0, the caption row's slot.
        Dim t As Integer
        Dim oPing As New Ping
        Dim oPingReply As PingReply

        Try
            ' The thread name set in initTable is the device's row index, which is also its index
            ' into MachineListAddress and MachineListRoundTrip.
            t = Int(Thread.CurrentThread.Name)

            ' Send blocks this thread until a reply arrives or the default timeout passes; an
            ' unresolvable host or empty address throws and is handled below.
            oPingReply = oPing.Send(MachineListAddress(t))
            If oPingReply.Status = IPStatus.Success Then
                ' RoundtripTime is in milliseconds. Values above 999999 are clamped, so a real
                ' reply never goes past the no-reply value.
                If oPingReply.RoundtripTime > 999999 Then
                    'If ping is longer than 999999ms we max at 999999.
                    MachineListRoundTrip(t) = 999999
                Else
                    ' A successful reply stores the measured milliseconds in this device's slot.
                    MachineListRoundTrip(t) = oPingReply.RoundtripTime
                End If
            Else
                'It failed because the device was offline.
                MachineListRoundTrip(t) = 999999
            End If
        Catch ex As System.Exception
            'The Send failed
            MachineListRoundTrip(t) = 999999
        End Try
        ' Reached on both paths, because the catch swallows every exception.
        oPing.Dispose()
    End Sub

    'Draw Data Grid Module
    'This is where the configuration data is loaded, so threshold values and options are
    'set here.

    ' The status page's delivery settings, read by DrawDataGrid and used by WriteWebMonitor.
    Private UploadMethod, CompleteFileName, FtpURI, FtpServer, FtpPort, FtpUserName, FtpPassword As String

    ''' <summary>
    ''' Reads the option elements of the same XML file; device, email and alert elements are ignored
    ''' here.
    ''' </summary>
    Public Sub DrawDataGrid()
        Try
            OutputErr("DrawDataGrid Subroutine Begin")
            ' 201 is the base width, and each enabled desktop column adds to it. For example,
            ' enabling only avg and lost gives 201 + 50 + 60 = 311.
            WindowWidth = 201
            ' Email texts and delivery settings are cleared first, so an element removed from the
            ' file does not keep its previous value after a reload.
            OfflineAlertEmailSubject = ""
            OfflineAlertEmailBody = ""
            OnlineAlertEmailSubject = ""
            OnlineAlertEmailBody = ""
            LatencyAlertEmailSubject = ""
            LatencyAlertEmailBody = ""
            LatencyAlertEmailResetSubject = ""
            LatencyAlertEmailResetBody = ""
            SendMailInfo(4) = ""
            Dim ElementValue As String
            FtpURI = ""
            CompleteFileName = ""
            UploadMethod = ""

            'First declare the xml reader and then begin reading.
            ElementValue = ""

            ' Every web column starts on. A webtable element with text "false" turns its column
            ' off; any other text leaves it on and adds its width and count.
            For a = 0 To WebMonitorColumns.Count - 1
                WebMonitorColumns(a) = True
            Next
            ' 197 and 2 cover the Name and Curr columns (indices 0 and 3), which have no webtable
            ' element and so are always shown. For example, address and ip set to anything but
            ' "false" and the other six "false" give width 197 + 120 + 100 = 417 and a column
            ' count of 4.
            WebMonitorWidth = 197
            WebMonitorColumnCount = 2

            'Read the settings from the XML System Configuration items,
            'including the ping interval that sets the interval of the ping timer
            Using MachinesXMLreader As XmlReader = XmlReader.Create(MachinesXMLpath)
                While MachinesXMLreader.Read
                    Dim Elementname As String = (MachinesXMLreader.Name)
                    ' These desktop column flags only widen WindowWidth; nothing records which
                    ' column is shown.
                    If Elementname = "tableavg" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            WindowWidth = WindowWidth + 50
                        End If
                    ElseIf Elementname = "tablemin" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            WindowWidth = WindowWidth + 50
                        End If
                    ElseIf Elementname = "tablemax" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            WindowWidth = WindowWidth + 50
                        End If
                    ElseIf Elementname = "tablesent" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            WindowWidth = WindowWidth + 60
                        End If
                    ElseIf Elementname = "tablereply" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            WindowWidth = WindowWidth + 60
                        End If
                    ElseIf Elementname = "tablelost" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            WindowWidth = WindowWidth + 60
                        End If
                    ElseIf Elementname = "offlinealertemail" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            OfflineAlertEmail = True
                        Else
                            OfflineAlertEmail = False
                        End If
                    ElseIf Elementname = "onlinealertemail" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            OnlineAlertEmail = True
                        Else
                            OnlineAlertEmail = False
                        End If
                    ElseIf Elementname = "latencyalertemail" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            LatencyAlertEmail = True
                        Else
                            LatencyAlertEmail = False
                        End If
                    ElseIf Elementname = "latencyalertokemail" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            LatencyAlertOKEmail = True
                        Else
                            LatencyAlertOKEmail = False
                        End If
                    ElseIf Elementname = "lossalertemail" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            LossAlertEmail = True
                        Else
                            LossAlertEmail = False
                        End If
                    ElseIf Elementname = "lossalertokemail" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            LossAlertOKEmail = True
                        Else
                            LossAlertOKEmail = False
                        End If
                    ElseIf Elementname = "deviationmode" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            deviationMode = True
                        Else
                            deviationMode = False
                        End If
                    ElseIf Elementname = "minimizetotray" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            MinimizeToTray = True
                        Else
                            MinimizeToTray = False
                        End If
                    ElseIf Elementname = "balloonalerts" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            BalloonAlerts = True
                        Else
                            BalloonAlerts = False
                        End If
                    ElseIf Elementname = "pinginterval" Then
                        ' CInt rounds and throws on non-numeric text. A throw lands in the outer
                        ' catch and skips the remaining elements and the interval and file-name
                        ' steps at the end.
                        PingInterval = CInt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "averagingperiod" Then
                        ' Int truncates, so "10.9" gives 10 samples.
                        AvgSamplesMax = Int(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "offlineemailsubject" Then
                        ' Email subjects and bodies are stored as Base64 in the file and decoded
                        ' through Decrypt.
                        OfflineAlertEmailSubject = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "offlineemailbody" Then
                        OfflineAlertEmailBody = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "onlineemailsubject" Then
                        OnlineAlertEmailSubject = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "onlineemailbody" Then
                        OnlineAlertEmailBody = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "latencyemailsubject" Then
                        LatencyAlertEmailSubject = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "latencyemailbody" Then
                        LatencyAlertEmailBody = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "latencyokemailsubject" Then
                        LatencyAlertEmailResetSubject = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "latencyokemailbody" Then
                        LatencyAlertEmailResetBody = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "lossemailsubject" Then
                        LossAlertEmailSubject = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "lossemailbody" Then
                        LossAlertEmailBody = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "lossokemailsubject" Then
                        LossAlertEmailResetSubject = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "lossokemailbody" Then
                        LossAlertEmailResetBody = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "webmonitorinterval" Then
                        WebMonitorInterval = CInt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "webmonitorpageinterval" Then
                        WebMonitorPageInterval = CInt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "webmonitorfilepath" Then
                        ' CompleteFileName is the local path used when the upload method is
                        ' "file"; FtpURI is used for "ftp".
                        CompleteFileName = MachinesXMLreader.ReadString
                    ElseIf Elementname = "webmonitor" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            WebMonitor = True
                        Else
                            WebMonitor = False
                        End If
                    ElseIf Elementname = "defaultgraph" Then
                        defaultGraph = MachinesXMLreader.ReadString
                    ElseIf Elementname = "webmonitorgraph" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            WebMonitorGraph = True
                        Else
                            WebMonitorGraph = False
                        End If
                    ElseIf Elementname = "webmonitorgraphheight" Then
                        WebMonitorGraphHeight = CInt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "webmonitorftpfilepath" Then
                        FtpURI = MachinesXMLreader.ReadString
                    ElseIf Elementname = "webmonitoruploadmethod" Then
                        UploadMethod = MachinesXMLreader.ReadString
                    ElseIf Elementname = "webmonitorftpserver" Then
                        FtpServer = MachinesXMLreader.ReadString
                    ElseIf Elementname = "webmonitorftpport" Then
                        FtpPort = MachinesXMLreader.ReadString
                    ElseIf Elementname = "webmonitorftpusername" Then
                        ' The FTP user name and password are Base64-decoded; server and port are
                        ' kept as plain text.
                        FtpUserName = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "webmonitorftppassword" Then
                        FtpPassword = Decrypt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "graphtype" Then
                        GraphType = MachinesXMLreader.ReadString
                    ElseIf Elementname = "graphlinethickness" Then
                        GraphLineThickness = CInt(MachinesXMLreader.ReadString)
                    ElseIf Elementname = "graphlatencylimits" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            GraphLatencyLimits = True
                        Else
                            GraphLatencyLimits = False
                        End If
                    ElseIf Elementname = "graphmachineaverage" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            GraphMachineAverage = True
                        Else
                            GraphMachineAverage = False
                        End If
                    ElseIf Elementname = "graphmachinemovingaverage" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            GraphMachineMovingAverage = True
                        Else
                            GraphMachineMovingAverage = False
                        End If
                    ElseIf Elementname = "graphdeviationaverage" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            GraphDeviationAverage = True
                        Else
                            GraphDeviationAverage = False
                        End If
                    ElseIf Elementname = "graphdeviationmovingaverage" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            GraphDeviationMovingAverage = True
                        Else
                            GraphDeviationMovingAverage = False
                        End If
                    ElseIf Elementname = "webtableaddress" Then
                        ElementValue = MachinesXMLreader.ReadString
                        ' Column indices follow PingTable's caption row: 1 Address, 2 IP, 4 Avg, 5
                        ' Min, 6 Max, 7 Sent, 8 Reply, 9 Lost. Unlike the flags above, only exact
                        ' "false" changes anything here.
                        If ElementValue = "false" Then
                            WebMonitorColumns(1) = False
                        Else
                            WebMonitorWidth = WebMonitorWidth + 120
                            WebMonitorColumnCount = WebMonitorColumnCount + 1
                        End If
                    ElseIf Elementname = "webtableip" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "false" Then
                            WebMonitorColumns(2) = False
                        Else
                            WebMonitorWidth = WebMonitorWidth + 100
                            WebMonitorColumnCount = WebMonitorColumnCount + 1
                        End If
                    ElseIf Elementname = "webtableavg" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "false" Then
                            WebMonitorColumns(4) = False
                        Else
                            WebMonitorWidth = WebMonitorWidth + 49
                            WebMonitorColumnCount = WebMonitorColumnCount + 1
                        End If
                    ElseIf Elementname = "webtablemin" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "false" Then
                            WebMonitorColumns(5) = False
                        Else
                            WebMonitorWidth = WebMonitorWidth + 49
                            WebMonitorColumnCount = WebMonitorColumnCount + 1
                        End If
                    ElseIf Elementname = "webtablemax" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "false" Then
                            WebMonitorColumns(6) = False
                        Else
                            WebMonitorWidth = WebMonitorWidth + 49
                            WebMonitorColumnCount = WebMonitorColumnCount + 1
                        End If
                    ElseIf Elementname = "webtablesent" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "false" Then
                            WebMonitorColumns(7) = False
                        Else
                            WebMonitorWidth = WebMonitorWidth + 59
                            WebMonitorColumnCount = WebMonitorColumnCount + 1
                        End If
                    ElseIf Elementname = "webtablereply" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "false" Then
                            WebMonitorColumns(8) = False
                        Else
                            WebMonitorWidth = WebMonitorWidth + 59
                            WebMonitorColumnCount = WebMonitorColumnCount + 1
                        End If
                    ElseIf Elementname = "webtablelost" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "false" Then
                            WebMonitorColumns(9) = False
                        Else
                            WebMonitorWidth = WebMonitorWidth + 59
                            WebMonitorColumnCount = WebMonitorColumnCount + 1
                        End If
                    ElseIf Elementname = "autoupdate" Then
                        ElementValue = MachinesXMLreader.ReadString
                        If ElementValue = "true" Then
                            updateAuto = True
                        Else
                            updateAuto = False
                        End If
                    End If
                End While
            End Using

            ' Only "file" and "ftp" are recognised; any other method leaves WebMonitorFileName as
            ' it was. The name is taken from the local path or the FTP URI, whichever matches the
            ' method.
            If UploadMethod = "file" Then
                WebMonitorFileName = GetGraphFileNameFromFilePath(CompleteFileName)
            ElseIf UploadMethod = "ftp" Then
                WebMonitorFileName = GetGraphFileNameFromURI(FtpURI)
            End If
            ' The interval is applied after the whole file is read, so pinginterval can appear
            ' anywhere in it. If the element is missing, PingInterval keeps its earlier value.
            PingTimer.Interval = PingInterval
            OutputErr("DrawDataGrid Subroutine Complete")

        Catch ex As System.Exception
            OutputErr("DrawDataGrid Subroutine: " & Err.GetException.Message)
        End Try

    End Sub

End Class
