Imports System.IO
Imports System.Threading
Imports System.Xml
Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub StartLoadsEveryDeviceAlertMailAccountAndColourOfTheShippedFile()
        Dim service = Start(Shipped())

        Assert.NotEmpty(LogEntries("It is running"))
        Dim saved As New XmlDocument
        saved.Load(MachinesPath)
        Assert.Equal("4.8.0", saved.SelectSingleNode("/clients/machinesversion").InnerText)
        Assert.Contains("Init Subroutine Complete", File.ReadAllText(ErrLogPath))

        Dim names = From row In service.PingTable.Rows.Cast(Of DataRow)() Skip 1 Select CStr(row("Name"))
        Assert.Equal({"Primary Heartbeat", "Secondary Heartbeat", "Local Device"}, names.ToArray())
        Assert.Equal("127.0.0.2", Row(service, "Local Device")("IP"))
        Dim alerts = From row In service.AlertTable.Rows.Cast(Of DataRow)() Skip 1 Where CStr(row("Name")) = "Local Device" Select CStr(row("Type")) & "/" & CStr(row("Action"))
        Assert.Equal({"offline/visual", "offline/log", "offline/email", "latency/visual", "latency/log", "latency/email",
                      "packetloss/visual", "packetloss/log", "packetloss/email"}, alerts.ToArray())
        Assert.Equal(2, service.EmailTable.Rows.Count)
        Assert.Equal("127.0.0.1", service.EmailTable.Rows(1)("EmailServer"))
        Assert.Equal("2525", service.EmailTable.Rows(1)("EmailSMTPPort"))
        Dim colours = From row In service.ColorTable.Rows.Cast(Of DataRow)() Select CStr(row("Name"))
        Assert.Equal(23, colours.Distinct().Count())
        Assert.Equal(Drawing.Color.FromArgb(255, 165, 0).ToArgb(), service.GetColor("latency2row").ToArgb())
    End Sub

    <Fact>
    Public Sub UpgradeBringsAnUnversionedFileToTheCurrentFormat()
        Dim upgraded = Upgrade("<clients>" &
            "<client><name>Old Box</name><address>127.0.0.1</address><offlinealertsoundlimit>60</offlinealertsoundlimit><offlinealertemaillimit>300</offlinealertemaillimit>" &
            "<latencyalertsoundthreshold>150</latencyalertsoundthreshold><latencyalertsoundresetthreshold>140</latencyalertsoundresetthreshold><latencyalertsoundlimit>10</latencyalertsoundlimit>" &
            "<latencyalertemailthreshold>200</latencyalertemailthreshold><latencyalertemailresetthreshold>190</latencyalertemailresetthreshold><latencyalertemaillimit>60</latencyalertemaillimit></client>" &
            "<emailserver>127.0.0.1</emailserver><emailfrom>from@localhost</emailfrom><emailto>to@localhost</emailto><emailpassword>secret</emailpassword><emailsmtpport>2525</emailsmtpport>" &
            "<offlineemailsubject>%name% is offline</offlineemailsubject></clients>")
        Assert.Equal("4.8.0", upgraded.SelectSingleNode("/clients/machinesversion").InnerText)
        Dim clients = From node As XmlNode In upgraded.SelectNodes("/clients/client/name") Select node.InnerText
        Assert.Equal({"Primary Heartbeat", "Secondary Heartbeat", "Old Box"}, clients.ToArray())
        Assert.Equal(9, upgraded.SelectNodes("/clients/client[name='Old Box']/alert").Count)
        Assert.Equal("300", upgraded.SelectSingleNode("/clients/client[name='Old Box']/alert[alerttype='offline' and alertaction='email']/alertthreshold").InnerText)
        Assert.Equal("127.0.0.1", upgraded.SelectSingleNode("/clients/client/alert[alertaction='email']/alertemailname").InnerText)
        Assert.NotNull(upgraded.SelectSingleNode("/clients/color[colorname='latency1row']"))
        Assert.NotNull(upgraded.SelectSingleNode("/clients/color[colorname='graphcolor2']"))
        Assert.Null(upgraded.SelectSingleNode("/clients/emailserver"))
        Assert.Equal("to@localhost", upgraded.SelectSingleNode("/clients/email/emailto").InnerText)
        Assert.Equal("secret", Base64Text(upgraded.SelectSingleNode("/clients/email/emailpassword")))
        Assert.Equal("%name% is offline", Base64Text(upgraded.SelectSingleNode("/clients/offlineemailsubject")))
        Assert.Equal("file", upgraded.SelectSingleNode("/clients/webmonitoruploadmethod").InnerText)
    End Sub

    Private Shared Function Base64Text(ByVal node As XmlNode) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(node.InnerText))
    End Function

    Private Shared Function Upgrade(ByVal xml As String) As XmlDocument
        File.WriteAllText(MachinesPath, xml)
        Dim service As New RalraDor
        CType(Member(service, "Timer1"), Timers.Timer).Enabled = False
        service.UpgradeXML(MachinesPath)
        Upgrade = New XmlDocument
        Upgrade.Load(MachinesPath)
    End Function

    <Fact>
    Public Sub UpgradeOfAVersionedFileRunsOnlyTheStagesItLacks()
        Dim oldClient As String = "<client><name>Old Box</name><address>127.0.0.1</address><offlinealertsoundlimit>60</offlinealertsoundlimit><offlinealertemaillimit>300</offlinealertemaillimit>" &
            "<latencyalertsoundthreshold>150</latencyalertsoundthreshold><latencyalertsoundresetthreshold>140</latencyalertsoundresetthreshold><latencyalertsoundlimit>10</latencyalertsoundlimit>" &
            "<latencyalertemailthreshold>200</latencyalertemailthreshold><latencyalertemailresetthreshold>190</latencyalertemailresetthreshold><latencyalertemaillimit>60</latencyalertemaillimit>" &
            "<lossalertsoundthreshold>5</lossalertsoundthreshold><lossalertsoundresetthreshold>3</lossalertsoundresetthreshold><lossalertsoundlimit>120</lossalertsoundlimit>" &
            "<lossalertemailthreshold>10</lossalertemailthreshold><lossalertemailresetthreshold>8</lossalertemailresetthreshold><lossalertemaillimit>120</lossalertemaillimit></client>"
        Dim oldMail As String = "<emailserver>127.0.0.1</emailserver><emailfrom>from@localhost</emailfrom><emailto>to@localhost</emailto><emailsmtpport>2525</emailsmtpport>"

        Dim from35 = Upgrade("<clients><machinesversion>3.5.0</machinesversion>" & oldClient & oldMail & "</clients>")
        Assert.Equal("4.8.0", from35.SelectSingleNode("/clients/machinesversion").InnerText)
        Assert.Equal(1, from35.SelectNodes("/clients/client").Count)
        Assert.Equal(9, from35.SelectNodes("/clients/client/alert").Count)
        Assert.Equal("to@localhost", from35.SelectSingleNode("/clients/email/emailto").InnerText)
        Assert.Null(from35.SelectSingleNode("/clients/color[colorname='graphcolor']"))

        Dim from40 = Upgrade("<clients><machinesversion>4.0.0</machinesversion>" & oldClient & oldMail & "</clients>")
        Assert.Equal("4.8.0", from40.SelectSingleNode("/clients/machinesversion").InnerText)
        Assert.Equal(0, from40.SelectNodes("/clients/client/alert").Count)
        Assert.Equal("127.0.0.1", from40.SelectSingleNode("/clients/emailserver").InnerText)
        Assert.Equal("file", from40.SelectSingleNode("/clients/webmonitoruploadmethod").InnerText)
    End Sub

    <Fact>
    Public Sub UpdateIPsFillsMissingAddresses()
        Dim service = Start(WithClients(Heartbeats(), Client("Blank Box", "127.0.0.1"), Client("Null Box", "127.0.0.1")))
        ' Init's own lookup, then the one started here, run on oOutputThread; no tick runs beside them.
        service.oOutputThread.Join()
        Row(service, "Blank Box")("IP") = ""
        Row(service, "Null Box")("IP") = DBNull.Value

        service.UpdateIPs()
        service.oOutputThread.Join()

        Assert.Equal("127.0.0.1", Row(service, "Blank Box")("IP"))
        Assert.Equal("127.0.0.1", Row(service, "Null Box")("IP"))
    End Sub

    <Fact>
    Public Sub RefusedLicenceStopsPingingAndInitGoesOn()
        Dim service = Start(Shipped())

        Assert.False(CType(Member(service, "PingTimer"), Timers.Timer).Enabled)
        Assert.False(service.LicenseValid)
        Assert.Equal(1, service.LicenseDateLimit.Year)
        Dim errLog As String = File.ReadAllText(ErrLogPath)
        Assert.Contains("Your license has been revoked.", errLog)
        Assert.True(WaitFor(Function() File.ReadAllText(ErrLogPath).Contains("1 status:refused")))
        Assert.Contains("Init Subroutine Complete", errLog)
    End Sub

    <Fact>
    Public Sub WithoutDevModeTheErrorLogStaysEmpty()
        Dim doc = Shipped()
        SetSetting(doc, "devmode", "false")
        Start(doc)

        Assert.Equal("", File.ReadAllText(ErrLogPath))
    End Sub

    <Fact>
    Public Sub StartSwapsTheNewUpdaterIntoPlace()
        Dim updater As String = Path.Combine(Folder, "Zenbenex Ping Monitor Update.exe")
        File.WriteAllText(updater, "old")
        File.WriteAllText(updater & ".new", "new")

        Start(Shipped())

        Assert.Equal("new", File.ReadAllText(updater))
        Assert.False(File.Exists(updater & ".new"))
    End Sub

    <Fact>
    Public Sub AnUpdaterSwapThatFailsIsLoggedAndStartGoesOn()
        Dim updater As String = Path.Combine(Folder, "Zenbenex Ping Monitor Update.exe")
        File.Delete(updater)
        Directory.CreateDirectory(updater)
        File.WriteAllText(updater & ".new", "new")
        Try
            Start(Shipped())

            Dim errLog As String = File.ReadAllText(ErrLogPath)
            Assert.Contains("UpdateUpdater Subroutine Error", errLog)
            Assert.Contains("Your license has been revoked.", errLog)
            Assert.Contains("Init Subroutine Complete", errLog)
        Finally
            Directory.Delete(updater)
            File.Delete(updater & ".new")
        End Try
    End Sub

End Class
