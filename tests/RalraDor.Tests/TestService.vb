Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Xml

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the service as its Timer1 does, on a machines.xml beside the test assembly, and ticks
''' its ping timer, which the refused licence has stopped.
''' </summary>
Public Module TestService
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly MachinesPath As String = Path.Combine(Folder, "machines.xml")
    Public ReadOnly ErrLogPath As String = Path.Combine(Folder, "LLPMServiceErrLog.txt")
    Private ReadOnly ShippedPath As String = Path.GetFullPath(Path.Combine(Folder, "..", "..", "..", "..", "..", "src", "machines.xml"))

    Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Path.GetTempPath(), "ralrador-tests-eventlog-" & Process.GetCurrentProcess().Id))
    End Sub

    ''' <summary>The machines.xml that ships with the service.</summary>
    Public Function Shipped() As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(ShippedPath)
        Return doc
    End Function

    ''' <summary>The shipped machines.xml with these clients in place of its own.</summary>
    Public Function WithClients(ByVal ParamArray clients() As String) As XmlDocument
        Dim doc As XmlDocument = Shipped()
        For Each client As XmlNode In doc.SelectNodes("/clients/client")
            client.ParentNode.RemoveChild(client)
        Next
        Dim fragment As XmlDocumentFragment = doc.CreateDocumentFragment()
        fragment.InnerXml = String.Join("", clients)
        doc.DocumentElement.InsertAfter(fragment, doc.SelectSingleNode("/clients/machinesversion"))
        Return doc
    End Function

    Public Sub SetSetting(ByVal doc As XmlDocument, ByVal name As String, ByVal value As String)
        doc.SelectSingleNode("/clients/" & name).InnerText = value
    End Sub

    Public Function Client(ByVal name As String, ByVal address As String, ByVal ParamArray alerts() As String) As String
        Return "<client><name>" & name & "</name><address>" & address & "</address><deviationexclude>false</deviationexclude>" & String.Join("", alerts) & "</client>"
    End Function

    Public Function Alert(ByVal type As String, ByVal action As String, ByVal threshold As Integer, Optional ByVal emailName As String = "") As String
        Return "<alert><alerttype>" & type & "</alerttype><alertaction>" & action & "</alertaction><alertthreshold>" & threshold & "</alertthreshold>" &
            "<alertresetthreshold>0</alertresetthreshold><alertlimit>0</alertlimit><alertemailname>" & emailName & "</alertemailname><alertid>1</alertid></alert>"
    End Function

    Public Function Heartbeats(Optional ByVal address As String = "127.0.0.1") As String
        Return Client("Primary Heartbeat", address) & Client("Secondary Heartbeat", address)
    End Function

    ''' <summary>Writes machines.xml and runs the service's start-up as Timer1 does.</summary>
    Public Function Start(ByVal doc As XmlDocument) As RalraDor
        doc.Save(MachinesPath)
        Dim service As New RalraDor
        Invoke(service, "Timer1_Elapsed")
        Thread.Sleep(1000)
        Return service
    End Function

    ''' <summary>One tick of the ping timer, then time for its ping threads to answer.</summary>
    Public Sub Tick(ByVal service As RalraDor, Optional ByVal times As Integer = 1)
        For i As Integer = 1 To times
            Invoke(service, "PingTimer_Elapsed")
            Thread.Sleep(500)
        Next
    End Sub

    Public Sub Invoke(ByVal service As RalraDor, ByVal handler As String)
        GetType(RalraDor).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, New Object() {Nothing, Nothing})
    End Sub

    Public Function Member(ByVal service As RalraDor, ByVal name As String) As Object
        Return GetType(RalraDor).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service)
    End Function

    ''' <summary>The device's row of the PingTable.</summary>
    Public Function Row(ByVal service As RalraDor, ByVal name As String) As DataRow
        Return service.PingTable.Select("Name = '" & name & "'")(0)
    End Function

    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim deadline As DateTime = Now.AddSeconds(seconds)
        While Not condition()
            If Now > deadline Then Return False
            Thread.Sleep(100)
        End While
        Return True
    End Function

    ''' <summary>The messages of the event log "RalraDor Log" that name this text.</summary>
    Public Function LogEntries(ByVal text As String) As List(Of String)
        Dim found As New List(Of String)
        For Each entry As EventLogEntry In New EventLog("RalraDor Log").Entries
            If entry.Message.Contains(text) Then found.Add(entry.Message)
        Next
        Return found
    End Function

    Public Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function
End Module
