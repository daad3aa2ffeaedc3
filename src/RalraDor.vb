' A Windows service that waits on a one-shot start-up timer, then builds in-memory DataTables for
' ping results, running averages, colours, alerts and mail settings before it handles licensing
' and updates. Main hands the service to the service control manager, and the constructor arms
' Timer1. When Timer1 fires, it writes an event-log entry, upgrades machines.xml and calls init.
' Init defines the table schemas, calls initTable, swaps in a staged updater executable, checks
' the license (which starts or stops PingTimer) and starts a background update check. If an update
' is found and auto-update is set, that check launches the updater and ends this process.
' Diagnostics go to a text file through OutputErr only when Devmode is True.
Imports Microsoft.Win32
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel.Component
Imports System.ComponentModel.Container
Partial Public Class RalraDor
    Inherits System.ServiceProcess.ServiceBase

    'AutoUpdate
    Private LLA As ZenbenexActivation = New ZenbenexActivation
    Public LLProductVersion As String = "4.8.0"
    Public LLProductNumber As String = "0001"
    Public LLProductBeta As String = " Beta"
    Dim WebFormName As String = "Zenbenex Ping Monitor " + LLProductVersion
    ''' <summary>
    ''' 1440 minutes times 60 gives 86400 seconds, so one update check a day.
    ''' </summary>
    Public UpdateCheckInterval As Int32 = 1440 * 60 'in seconds
    Public UpdateCheckLast As DateTime = Now()
    Public UpdateIPLast As DateTime = Now()
    ''' <summary>
    ''' New Int32(1000) has an upper bound of 1000, so the list starts with 1001 zero entries rather
    ''' than being empty; indexes 0 to 1000 can be assigned without Add.
    ''' </summary>
    Public MachineListRoundTrip As New List(Of Int32)(New Int32(1000) {})
    ''' <summary>
    ''' Same sizing as the round-trip list, so it holds 1001 Nothing entries, one slot for each
    ''' index 0 to 1000.
    ''' </summary>
    Public MachineListAddress As New List(Of String)(New String(1000) {})
    ''' <summary>
    ''' Bound 15 gives 16 preset Nothing entries.
    ''' </summary>
    Public SendMailInfo As New List(Of String)(New String(15) {})
    ''' <summary>
    ''' Each call to CheckUpdate overwrites oOutputThread with a new thread, so it only refers to
    ''' the latest update check.
    ''' </summary>
    Public oOutputThread, webmonitorExporterThread As Thread
    Private PingInterval As Integer
    Private OfflineAlertEmail, OnlineAlertEmail, LatencyAlertEmail, LatencyAlertOKEmail, LossAlertEmail, LossAlertOKEmail As Boolean
    Private OfflineAlertEmailSubject, OfflineAlertEmailBody, OnlineAlertEmailSubject, OnlineAlertEmailBody, LatencyAlertEmailSubject, LatencyAlertEmailBody, LatencyAlertEmailResetSubject, LatencyAlertEmailResetBody, LossAlertEmailSubject, LossAlertEmailBody, LossAlertEmailResetSubject, LossAlertEmailResetBody As String
    Private WindowWidth As Integer = 180
    Private Devmode As Boolean = False
    Private PrimaryHeartbeat As Boolean = True
    Private SecondaryHeartbeat As Boolean = True
    Public TotalPings As Long = 0
    Public TotalUptime As DateTime = Now()
    Private deviationMode As Boolean = False
    Private HeartbeatDownLogged As Boolean = False
    ''' <summary>
    ''' The column fields below are added to this table by init. A DataColumn can belong to only one
    ''' table, so a second run of init would throw when it re-adds them; that exception is caught
    ''' and logged there.
    ''' </summary>
    Public PingTable As New DataTable("PingTable")
    Public NameCol As New DataColumn("Name")
    Public AddressCol As New DataColumn("Address")
    Public IPCol As New DataColumn("IP")
    Public CurrCol As New DataColumn("Curr")
    Public AvgCol As New DataColumn("Avg")
    Public MinCol As New DataColumn("Min")
    Public MaxCol As New DataColumn("Max")
    Public SentCol As New DataColumn("Sent")
    Public ReplyCol As New DataColumn("Reply")
    Public LostCol As New DataColumn("Lost")
    Public RoundTripCol As New DataColumn("RoundTrip")
    Public OfflineSinceCol As New DataColumn("OfflineSince")
    Public DeviationExcludeCol As New DataColumn("DeviationExclude")
    ''' <summary>
    ''' A shared row cursor that loops such as the one in init reassign, so its value after a call
    ''' is whatever row was last visited.
    ''' </summary>
    Public PingTableRow As DataRow
    Dim AvgTable As New DataTable("AvgTable")
    Dim AvgNameCol As New DataColumn("Name")
    Dim AvgCurrCol As New DataColumn("Curr")
    Dim AvgDateCol As New DataColumn("Date")
    Dim AvgAvgCol As New DataColumn("Avg")
    Dim AvgDeviationCol As New DataColumn("AvgDeviation")
    Dim AvgTableRow As DataRow
    Public ColorTable As New DataTable("ColorTable")
    Public ColorNameCol As New DataColumn("Name")
    Public ColorRedCol As New DataColumn("Red")
    Public ColorGreenCol As New DataColumn("Green")
    Public ColorBlueCol As New DataColumn("Blue")
    Public ColorSampleCol As New DataColumn("Sample")
    Public ColorTableRow As DataRow
    Public AvgSamplesMax As Double = 0
    Public AlertTable As New DataTable("AlertTable")
    Public AlertNameCol As New DataColumn("Name")
    Public AlertTypeCol As New DataColumn("Type")
    Public AlertActionCol As New DataColumn("Action")
    Public AlertThresholdCol As New DataColumn("Threshold")
    Public AlertResetThresholdCol As New DataColumn("ResetThreshold")
    Public AlertLimitCol As New DataColumn("Limit")
    Public AlertEmailNameCol As New DataColumn("EmailName")
    Public AlertOverThresholdSinceCol As New DataColumn("OverThresholdSince")
    Public AlertTrippedCol As New DataColumn("Tripped")
    Public AlertIDCol As New DataColumn("ID")
    Public AlertThresholdIntCol As New DataColumn("ThresholdInt")
    Public AlertTableRow As DataRow
    Public EmailTable As New DataTable("EmailTable")
    Public EmailNameCol As New DataColumn("EmailName")
    Public EmailFromCol As New DataColumn("EmailFrom")
    Public EmailToCol As New DataColumn("EmailTo")
    Public EmailServerCol As New DataColumn("EmailServer")
    Public EmailSMTPPortCol As New DataColumn("EmailSMTPPort")
    Public EmailUserNameCol As New DataColumn("EmailUserName")
    Public EmailPasswordCol As New DataColumn("EmailPassword")
    Public EmailTableRow As DataRow
    ''' <summary>
    ''' Line break used to build the multi-line entries written through OutputErr.
    ''' </summary>
    Public cr As String = System.Environment.NewLine
    Public WebMonitorLastExported As DateTime
    Public WebMonitorInterval As Integer = 600
    Public WebMonitorPageInterval As Integer = 600
    Public WebMonitor As Boolean = False
    Public WebMonitorFileName As String = False
    Public WebMonitorInternalFilePath As String = ""
    Public WebMonitorOutputStr As String = ""
    Public bmp2, WebMonitorBMP As Bitmap
    Public MinimizeToTray, BalloonAlerts As Boolean
    Private initDone As Boolean = False
    Private defaultGraph As String = ""
    Private WebMonitorGraph As Boolean = False
    Private WebMonitorGraphHeight As Integer = 100
    Private GraphPanelWidth As Integer = 0
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Holds the PingTable index of the row whose Name matches defaultGraph. Init sets it, and it
    ''' stays 1 when no row matches.
    ''' </summary>
    Private currentRowIndex As Integer = 1
    ''' <summary>
    ''' Created in init and started or stopped only from CheckLicense, according to the license
    ''' status. It must exist before CheckLicense runs.
    ''' </summary>
    Friend WithEvents PingTimer As System.Timers.Timer
    ''' <summary>
    ''' Services run with a working directory that is not the program folder, so every file path
    ''' here, like this one, is built from the AppDomain base directory instead of a relative name.
    ''' </summary>
    Private MachinesXMLpath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "machines.xml")
    Private SettingsLastRefreshed As DateTime

    ''' <summary>
    ''' Only sets the service name and arms Timer1. The timer is enabled here, so the 30-second
    ''' start-up delay counts from construction.
    ''' </summary>
    Public Sub New()
        InitializeComponents()
    End Sub

    ''' <summary>
    ''' Writes nothing unless Devmode is True. The file is opened, appended to and closed on every
    ''' call, so no handle is kept between messages; the worker threads take turns.
    ''' </summary>
    Private Sub OutputErr(ByVal ErrString As String)
        If Devmode Then
            SyncLock GetType(RalraDor)
                ' File.AppendText creates the log when it is missing. Holding the type-wide lock
                ' keeps writes from separate threads from overlapping in the one file.
                Dim errWriter As StreamWriter = File.AppendText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LLPMServiceErrLog.txt"))
                errWriter.WriteLine(Now.ToString & " " & ErrString)
                errWriter.Flush()
                errWriter.Close()
                errWriter = Nothing
            End SyncLock
        End If
    End Sub
    Private Sub InitializeComponents()
        Me.ServiceName = "RalraDor" 'name of the service
        Me.AutoLog = True 'auto logging to event viewer (default)
        Me.CanStop = True 'can stop service

        Me.Timer1 = New System.Timers.Timer
        Me.Timer1.Interval = 30000 'miliseconds (60 seconds = 60000)
        Me.Timer1.AutoReset = False 'one start-up run, however long it takes
        Me.Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' ServiceBase.Run blocks while the service control manager drives OnStart and OnStop. It
    ''' returns only when the service process is finished.
    ''' </summary>
    <MTAThread()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New RalraDor()}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents Timer1 As System.Timers.Timer

    Protected Overrides Sub OnStart(ByVal args() As String)
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        Me.Timer1.Enabled = True
    End Sub

    Protected Overrides Sub OnStop()
        Me.Timer1.Enabled = False
    End Sub

    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        Me.PingTimer = New System.Timers.Timer

        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PingTimer, System.ComponentModel.ISupportInitialize).BeginInit()

        Me.Timer1.Enabled = True

        '
        'serviceName
        '
        Me.ServiceName = "RalraDor"

        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PingTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' One-shot start-up handler: Timer1 does not reset itself, so a start-up that takes longer than
    ''' its interval is not run again. It upgrades machines.xml, runs init, then disables Timer1.
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Dim appEventLog As New EventLog

        ' The source is registered once, against a custom log. Later starts find it and only set
        ' appEventLog.Source, so the entry is written without registering again.
        If Not EventLog.SourceExists("RalraDor") Then
            EventLog.CreateEventSource("RalraDor", "RalraDor Log")
        End If
        ' Set the source name for writing log entries.
        appEventLog.Source = "RalraDor"

        ' Write an entry to the event log.
        appEventLog.WriteEntry("It is running", _
                            EventLogEntryType.Information)



        UpgradeXML(MachinesXMLpath)
        init()
        Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' Runs once from the start-up timer. Its steps are order-dependent: truncate the log, create
    ''' PingTimer, define every table schema, fill tables, then do the update and license work. Any
    ''' exception stops the rest of the sequence and is only logged.
    ''' </summary>
    Public Sub init()
        Try
            ' Opening a StreamWriter on the path without append mode empties the file. Closing it
            ' at once leaves a fresh, empty log for each start before the first OutputErr appends
            ' to it.
            Dim sw As TextWriter = New StreamWriter(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LLPMServiceErrLog.txt"))
            sw.Close()
            OutputErr("Init Subroutine Begin")

            ' PingTimer must be created before CheckLicense, which calls Start or Stop on it.
            ' Otherwise that call would fail on a null reference.
            PingTimer = New Timers.Timer
            WebMonitorInternalFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ping.htm")

            'initialize datatables
            NameCol.DataType = System.Type.GetType("System.String")
            ' Columns must be on the table before rows are added, so every schema here is built
            ' before initTable is called.
            PingTable.Columns.Add(NameCol)
            AddressCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(AddressCol)
            IPCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(IPCol)
            CurrCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(CurrCol)
            AvgCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(AvgCol)
            MinCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(MinCol)
            MaxCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(MaxCol)
            SentCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(SentCol)
            ReplyCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(ReplyCol)
            LostCol.DataType = System.Type.GetType("System.String")
            PingTable.Columns.Add(LostCol)
            ' Most PingTable columns are strings holding display text. RoundTrip, OfflineSince and
            ' DeviationExclude are typed, so values stored there must convert to Int32, DateTime
            ' and Boolean.
            RoundTripCol.DataType = System.Type.GetType("System.Int32")
            PingTable.Columns.Add(RoundTripCol)
            OfflineSinceCol.DataType = System.Type.GetType("System.DateTime")
            PingTable.Columns.Add(OfflineSinceCol)
            DeviationExcludeCol.DataType = System.Type.GetType("System.Boolean")
            PingTable.Columns.Add(DeviationExcludeCol)

            AvgNameCol.DataType = System.Type.GetType("System.String")
            AvgTable.Columns.Add(AvgNameCol)
            AvgCurrCol.DataType = System.Type.GetType("System.Int32")
            AvgTable.Columns.Add(AvgCurrCol)
            AvgDateCol.DataType = System.Type.GetType("System.DateTime")
            AvgTable.Columns.Add(AvgDateCol)
            AvgAvgCol.DataType = System.Type.GetType("System.Int32")
            AvgTable.Columns.Add(AvgAvgCol)
            AvgDeviationCol.DataType = System.Type.GetType("System.Int32")
            AvgTable.Columns.Add(AvgDeviationCol)


            ColorNameCol.DataType = System.Type.GetType("System.String")
            ColorTable.Columns.Add(ColorNameCol)
            ColorRedCol.DataType = System.Type.GetType("System.Int16")
            ColorTable.Columns.Add(ColorRedCol)
            ColorGreenCol.DataType = System.Type.GetType("System.Int16")
            ColorTable.Columns.Add(ColorGreenCol)
            ColorBlueCol.DataType = System.Type.GetType("System.Int16")
            ColorTable.Columns.Add(ColorBlueCol)
            ColorSampleCol.DataType = System.Type.GetType("System.String")
            ColorTable.Columns.Add(ColorSampleCol)
            'Alerts Tab
            AlertTypeCol.DataType = System.Type.GetType("System.String")
            AlertTable.Columns.Add(AlertTypeCol)
            AlertActionCol.DataType = System.Type.GetType("System.String")
            AlertTable.Columns.Add(AlertActionCol)
            AlertThresholdCol.DataType = System.Type.GetType("System.String")
            AlertTable.Columns.Add(AlertThresholdCol)
            AlertResetThresholdCol.DataType = System.Type.GetType("System.String")
            AlertTable.Columns.Add(AlertResetThresholdCol)
            AlertLimitCol.DataType = System.Type.GetType("System.String")
            AlertTable.Columns.Add(AlertLimitCol)
            AlertEmailNameCol.DataType = System.Type.GetType("System.String")
            AlertTable.Columns.Add(AlertEmailNameCol)
            AlertOverThresholdSinceCol.DataType = System.Type.GetType("System.DateTime")
            AlertTable.Columns.Add(AlertOverThresholdSinceCol)
            AlertTrippedCol.DataType = System.Type.GetType("System.Boolean")
            AlertTable.Columns.Add(AlertTrippedCol)
            AlertNameCol.DataType = System.Type.GetType("System.String")
            AlertTable.Columns.Add(AlertNameCol)
            AlertIDCol.DataType = System.Type.GetType("System.String")
            AlertTable.Columns.Add(AlertIDCol)
            AlertThresholdIntCol.DataType = System.Type.GetType("System.Int32")
            AlertTable.Columns.Add(AlertThresholdIntCol)

            'Email Tab
            EmailNameCol.DataType = System.Type.GetType("System.String")
            EmailTable.Columns.Add(EmailNameCol)
            EmailFromCol.DataType = System.Type.GetType("System.String")
            EmailTable.Columns.Add(EmailFromCol)
            EmailToCol.DataType = System.Type.GetType("System.String")
            EmailTable.Columns.Add(EmailToCol)
            EmailServerCol.DataType = System.Type.GetType("System.String")
            EmailTable.Columns.Add(EmailServerCol)
            EmailPasswordCol.DataType = System.Type.GetType("System.String")
            EmailTable.Columns.Add(EmailPasswordCol)
            EmailUserNameCol.DataType = System.Type.GetType("System.String")
            EmailTable.Columns.Add(EmailUserNameCol)
            EmailSMTPPortCol.DataType = System.Type.GetType("System.String")
            EmailTable.Columns.Add(EmailSMTPPortCol)


            ' Runs after all five schemas exist. initDone is set only when initTable returns
            ' without throwing.
            initTable()
            initDone = True
            ' When several rows share the defaultGraph name, the last match wins, because the loop
            ' keeps overwriting currentRowIndex.
            For i As Integer = 1 To PingTable.Rows.Count - 1
                PingTableRow = PingTable.Rows(i)
                If defaultGraph = PingTableRow("Name") Then
                    currentRowIndex = i
                End If
            Next

            ' This only creates the thread object bound to WriteWebMonitor. It is not started in
            ' this method.
            webmonitorExporterThread = New System.Threading.Thread(AddressOf WriteWebMonitor)


            ' The updater is swapped before any update can launch it. CheckLicense runs before
            ' CheckUpdate because the update check passes LicenseVersionLimit, which CheckLicense
            ' sets.
            UpdateUpdater()
            CheckLicense()
            CheckUpdate()
            UpdateIPs()
            OutputErr("Init Subroutine Complete")
        Catch
            OutputErr("Init Subroutine Error: " & Err.GetException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the updater executable with a staged ".new" copy, if one exists. Nothing changes
    ''' when no staged file is present.
    ''' </summary>
    Public Sub UpdateUpdater()
        Try
            ' The running updater is ended first so its executable is not locked when it is
            ' deleted or replaced.
            killProcess("Zenbenex Ping Monitor Update.exe")
            OutputErr("Checking to see if there is a Zenbenex Ping Monitor Update.exe.new")
            If File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenbenex Ping Monitor Update.exe.new")) Then
                OutputErr("Zenbenex Ping Monitor Update.exe.new Exists. Checking to see if there is a Zenbenex Ping Monitor Update.exe to replace")

                If File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenbenex Ping Monitor Update.exe")) Then
                    OutputErr("Zenbenex Ping Monitor Update.exe Exists. Trying to delete it")
                    ' File.Move throws when the destination already exists, so the old executable
                    ' is removed first. If this delete throws, control jumps to the Catch and the
                    ' staged file stays in place.
                    File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenbenex Ping Monitor Update.exe"))
                    OutputErr("Zenbenex Ping Monitor Update.exe Deleted")
                End If
                OutputErr("Moving Zenbenex Ping Monitor Update.exe.new to Zenbenex Ping Monitor Update.exe ")


                ' A rename inside the same folder, so after it succeeds only the new executable
                ' remains and the ".new" name is gone.
                File.Move(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenbenex Ping Monitor Update.exe.new"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenbenex Ping Monitor Update.exe"))
                OutputErr("Zenbenex Ping Monitor Update.exe move completed ")
            End If
        Catch ex As Exception
            OutputErr("UpdateUpdater Subroutine Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' These fields are filled by CheckLicense from the array that LLA.checkLicense returns.
    ''' </summary>
    Public LicenseDateLimit As DateTime
    Public LicenseVersionLimit As String
    Private LicenseLastChecked As DateTime

    ''' <summary>
    ''' Reads the license status from index 1 of the returned array, copies the name, company and
    ''' limits into fields, then starts or stops PingTimer according to that status.
    ''' </summary>
    Public Sub CheckLicense()
        ' The 21-slot array is replaced by the array checkLicense returns. The indexes read here
        ' (0 to 7 and 9) must exist in that returned array.
        Dim LicenseArray(20) As String
        LicenseArray = LLA.checkLicense(LLProductNumber, LLProductVersion)
        OutputErr("Serial: " & LicenseArray(0) & cr & _
               "Status: " & LicenseArray(1) & cr & _
               "Name: " & LicenseArray(2) & cr & _
               "Company: " & LicenseArray(3) & cr & _
               "DateLimit: " & LicenseArray(4) & cr & _
               "VersionLimit: " & LicenseArray(5) & cr & _
               "LastVerified: " & LicenseArray(6) & cr & _
               "Function: " & LicenseArray(7) & cr & _
               "License Last checked: " & LicenseArray(9))
        LicenseCustomerName = LicenseArray(2)
        LicenseCompanyName = LicenseArray(3)
        ' Parsed before the status is examined, so LicenseDateLimit is set even when the license
        ' turns out not to be valid.
        LicenseDateLimit = LLA.StringToDateTime(LicenseArray(4))
        LicenseVersionLimit = LicenseArray(5)
        ' Matching is exact and case-sensitive. Only the first matching Case runs, so when two
        ' Cases list the same string, the later one is never reached.
        Select Case LicenseArray(1)
            ' Only "valid" starts the ping timer. The other recognised statuses stop it.
            Case "valid" : LicenseValid = True : PingTimer.Start()
            Case "localcorrupt" : PingTimer.Stop() : OutputErr("License is corrupt. Please update your license.")
            Case "writelocalerror:" : PingTimer.Stop() : OutputErr("Error creating license. Contact Northwind Traders for support.")
            Case "dateexpired" : PingTimer.Stop() : OutputErr("License expired on " & LicenseArray(4) & ". Please update your license.")
            Case "versionexpired" : PingTimer.Stop() : OutputErr("Your license is not valid for this version. " & cr & "Your license: " & LicenseArray(5) & cr & "This version: " & LLProductVersion & cr & "Please update your license.")
            ' Only this status clears LicenseValid. The other failure statuses stop pinging but
            ' leave LicenseValid at its current value, True by default.
            Case "invalid" : LicenseValid = False : PingTimer.Stop() : OutputErr("Your license has been revoked. Please contact Northwind Traders for more information.")
            Case "localcorrupt" : PingTimer.Stop() : OutputErr("Your license is corrupt. Please contact Northwind Traders for more information.")
            ' An unrecognised status neither starts nor stops PingTimer, so the timer keeps
            ' whatever state it already had.
            Case Else : OutputErr("CheckLicense unhandled License(1) case.")
        End Select
    End Sub

    ''' <summary>
    ''' Starts as True, so until CheckLicense reports "invalid" the license counts as valid.
    ''' </summary>
    Public LicenseValid As Boolean = True
    Public LicenseCustomerName As String = ""
    Public LicenseCompanyName As String = ""
    Private GraphType As String
    Private GraphLineThickness As Integer
    Private GraphLatencyLimits As Boolean
    Private GraphMachineAverage As Boolean
    Private GraphMachineMovingAverage As Boolean
    Private GraphDeviationAverage As Boolean
    Private GraphDeviationMovingAverage As Boolean
    ''' <summary>
    ''' Bound 20 gives 21 entries, all False, indexed 0 to 20.
    ''' </summary>
    Private WebMonitorColumns As New List(Of Boolean)(New Boolean(20) {})
    Private WebMonitorWidth As Integer
    Private WebMonitorColumnCount As Integer
    Public VersionCurrent As String
    Public VersionAvailable As String
    Public VersionChanges As String
    ''' <summary>
    ''' Runs the update check on its own thread so that init and service start-up do not wait for
    ''' it.
    ''' </summary>
    Public Sub CheckUpdate()
        oOutputThread = New System.Threading.Thread(AddressOf CheckUpdateSub)
        Try
            With oOutputThread
                .Name = Now.ToString() & "CheckUpdateSub"
                .Priority = Threading.ThreadPriority.BelowNormal
                ' A background thread does not keep the process alive, and BelowNormal priority
                ' keeps the check from competing with other work.
                .IsBackground = True
                .Start()
            End With
        Catch ex As Exception
            If Devmode Then
                OutputErr(ex.Message)
            End If

        End Try

    End Sub

    Private updateAuto As Boolean
    Private updateAvailable As Boolean
    ''' <summary>
    ''' Runs on the thread created by CheckUpdate. It has no Try block, so exceptions from the
    ''' update call are not logged here.
    ''' </summary>
    Public Sub CheckUpdateSub()

        Dim UpdateArray(20) As String

        ' Passes LicenseVersionLimit, so a check made before CheckLicense has run sends Nothing
        ' for it.
        UpdateArray = LLA.CheckForUpdate(LLProductNumber, LLProductVersion, LicenseVersionLimit)
        OutputErr("1 status:" & UpdateArray(1) + cr + _
                  "2 subroutine:" & UpdateArray(2) & cr & _
                  "3 error exception:" & UpdateArray(3) & cr & _
                  "4 update version avail:" & UpdateArray(4) & cr & _
                  "5 most current version:" & UpdateArray(5) & cr & _
                  "current version:" & LLProductVersion & cr & _
                  "version limit:" & LicenseVersionLimit & cr & _
                  "6 changes:" & UpdateArray(6))
        VersionCurrent = UpdateArray(5)
        VersionAvailable = UpdateArray(4)
        VersionChanges = UpdateArray(6)
        ' Only "available" is acted on. It installs only when updateAuto is True; otherwise it
        ' just sets updateAvailable, and VersionAvailable and VersionChanges stay readable.
        Select Case UpdateArray(1)
            Case "available"
                updateAvailable = True
                If updateAuto Then
                    UpdateInstall()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Launches the updater from the program folder and then ends this process at once, so the
    ''' service is not running while the updater works.
    ''' </summary>
    Public Sub UpdateInstall()
        Try
            Dim myProcess As New Process()

            OutputErr("Installing update from version " + LLProductVersion + " to " + VersionAvailable)
            myProcess.StartInfo.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenbenex Ping Monitor Update.exe")
            ' The arguments are the available version followed by " service", which gives the
            ' updater the target version and a second "service" word.
            myProcess.StartInfo.Arguments = VersionAvailable + " service"
            myProcess.StartInfo.UseShellExecute = False
            myProcess.StartInfo.CreateNoWindow = True

            myProcess.StartInfo.RedirectStandardInput = False
            myProcess.StartInfo.RedirectStandardOutput = False

            myProcess.Start()
            ' Kill ends the process immediately, so OnStop and any cleanup do not run. If Start
            ' throws first, for example because the updater file is missing, the Catch logs it and
            ' the service keeps running.
            Process.GetCurrentProcess().Kill()
        Catch e As Exception
            OutputErr("UpdateInstall Subroutine Error: " & e.Message)
        End Try
    End Sub

End Class
