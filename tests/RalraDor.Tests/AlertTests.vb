Imports System.IO
Imports netDumbster.smtp
Imports Xunit

Public Class AlertTests

    Private Shared Function PageRow(ByVal service As RalraDor, ByVal name As String) As String
        Dim page As String = service.WebMonitorOutputStr
        Dim cell As Integer = page.IndexOf(">" & name & "</td>")
        Dim rowStart As Integer = page.LastIndexOf("<tr style=", cell)
        Return page.Substring(rowStart, cell - rowStart)
    End Function

    <Fact>
    Public Sub VisualAlertsColourTheirDevicesRows()
        Dim doc = WithClients(Heartbeats(),
            Client("Down Box", "offline.invalid", Alert("offline", "visual", 0)),
            Client("Slow Box", "127.0.0.1", Alert("latency", "visual", 0), Alert("latency", "visual", 0)),
            Client("Lossy Box", "127.0.0.1", Alert("latency", "visual", 0), Alert("packetloss", "visual", 0)),
            Client("Quiet Box", "127.0.0.1", Alert("latency", "visual", 5000)))
        SetSetting(doc, "webmonitorinterval", "0")
        Dim service = Start(doc)

        Tick(service)

        ' offlinerow / offlinetext
        Assert.StartsWith("<tr style=""color:rgb( 255, 255, 255);background-color:rgb( 255, 0, 0)"">", PageRow(service, "Down Box"))
        ' both latency levels: latency2row / latency2text
        Assert.StartsWith("<tr style=""color:rgb( 0, 0, 0);background-color:rgb( 255, 165, 0)"">", PageRow(service, "Slow Box"))
        ' latency1row and loss1row blended half and half
        Assert.StartsWith("<tr style=""color:rgb( 0, 0, 0);background-color:rgb( 195, 230, 125)"">", PageRow(service, "Lossy Box"))
        ' normalrow / normaltext
        Assert.StartsWith("<tr style=""color:rgb( 255, 255, 0);background-color:rgb( 0, 0, 0)"">", PageRow(service, "Quiet Box"))
    End Sub

    <Fact>
    Public Sub LogAlertWritesOneOfflineAndOneOnlineEntry()
        Dim service = Start(WithClients(Heartbeats(), Client("Log Box", "offline.invalid", Alert("offline", "log", 0))))

        Tick(service, 2)
        Assert.Equal(1, LogEntries("Log Box offline.invalid Offline").Count)

        Row(service, "Log Box")("Address") = "127.0.0.1"
        Tick(service, 3)
        Assert.Equal(1, LogEntries("Log Box offline.invalid Offline").Count)
        Assert.Equal(1, LogEntries("Log Box 127.0.0.1 Online").Count)
    End Sub

    <Fact>
    Public Sub HeartbeatsDownStopSamplingAndAreLoggedOnceEachWay()
        Dim service = Start(WithClients(Heartbeats("offline.invalid"), Client("Beat Box", "127.0.0.1")))

        Tick(service, 3)
        Assert.Equal(1, LogEntries("Heartbeat  Not Responding").Count)
        Assert.Equal("0", Row(service, "Beat Box")("Sent"))

        Row(service, "Primary Heartbeat")("Address") = "127.0.0.1"
        Tick(service, 3)
        Assert.Equal(1, LogEntries("Heartbeat  Not Responding").Count)
        Assert.Equal(1, LogEntries("Heartbeat  Responding Again").Count)
        Assert.NotEqual("0", Row(service, "Beat Box")("Sent"))
    End Sub

    <Fact>
    Public Sub EmailAlertSendsTheAccountsOfflineAndOnlineMails()
        Dim port As Integer = FreePort()
        Dim doc = WithClients(Heartbeats(), Client("Mail Box", "offline.invalid", Alert("offline", "email", 0, "second")))
        Dim second As Xml.XmlNode = doc.SelectSingleNode("/clients/email").Clone()
        second.SelectSingleNode("emailname").InnerText = "second"
        second.SelectSingleNode("emailto").InnerText = "second@localhost"
        second.SelectSingleNode("emailsmtpport").InnerText = port.ToString
        doc.DocumentElement.AppendChild(second)
        Using server As SimpleSmtpServer = SimpleSmtpServer.Start(port)
            Dim service = Start(doc)

            Tick(service, 2)
            Assert.True(WaitFor(Function() server.ReceivedEmailCount = 1))
            Dim offline As SmtpMessage = server.ReceivedEmail(0)
            Assert.Equal("second@localhost", offline.ToAddresses(0).Address)
            Assert.Equal("Mail Box (offline.invalid) is offline", offline.Headers("Subject"))
            Assert.StartsWith("Mail Box at offline.invalid has not answered for  0 seconds as of ", offline.MessageParts(0).BodyData)

            Row(service, "Mail Box")("Address") = "127.0.0.1"
            Tick(service, 3)
            Assert.True(WaitFor(Function() server.ReceivedEmailCount = 2))
            Assert.Contains("Mail Box (127.0.0.1) is online", server.ReceivedEmail.Select(Function(mail) mail.Headers("Subject")))
        End Using
    End Sub

    <Fact>
    Public Sub MailsOfOneTickAndTheirResetMailsGoThroughTheirOwnAlertsAccounts()
        Dim port As Integer = FreePort()
        Dim doc = WithClients(Heartbeats(), Client("Lossy Box", "offline.invalid", Alert("packetloss", "email", 10, "second"), Alert("packetloss", "email", 20, "local")))
        SetSetting(doc, "averagingperiod", "2")
        SetSetting(doc, "email/emailsmtpport", port.ToString)
        Dim second As Xml.XmlNode = doc.SelectSingleNode("/clients/email").Clone()
        second.SelectSingleNode("emailname").InnerText = "second"
        second.SelectSingleNode("emailto").InnerText = "second@localhost"
        doc.DocumentElement.AppendChild(second)
        Using server As SimpleSmtpServer = SimpleSmtpServer.Start(port)
            Dim service = Start(doc)

            ' Two samples a window: lost, lost, then 50% loss trips both alerts, then 0% resets both.
            Tick(service)
            Row(service, "Lossy Box")("Address") = "127.0.0.1"
            Tick(service, 3)

            Assert.True(WaitFor(Function() server.ReceivedEmailCount = 4))
            Dim mails = From mail In server.ReceivedEmail Order By mail.ToAddresses(0).Address, mail.Headers("Subject") Select mail.ToAddresses(0).Address & " " & mail.Headers("Subject")
            Assert.Equal({"admin@localhost Lossy Box (127.0.0.1) loss  50% above  20%", "admin@localhost Lossy Box (127.0.0.1) loss below  0%",
                          "second@localhost Lossy Box (127.0.0.1) loss  50% above  10%", "second@localhost Lossy Box (127.0.0.1) loss below  0%"}, mails.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub MailThatCannotBeSentGoesToTheErrorLog()
        Dim doc = WithClients(Heartbeats(), Client("Mail Box", "offline.invalid", Alert("offline", "email", 0, "local")))
        SetSetting(doc, "email/emailsmtpport", FreePort().ToString)
        Dim service = Start(doc)

        Tick(service)

        Assert.True(WaitFor(Function() File.ReadAllText(ErrLogPath).Contains("SendMail Subroutine Error")))
    End Sub

End Class
