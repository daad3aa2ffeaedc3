Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

Public Class PageTests

    Private Shared Function TempFolder() As String
        TempFolder = Path.Combine(Path.GetTempPath(), "ralrador-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(TempFolder)
    End Function

    <Fact>
    Public Sub PageAndGraphAreDeliveredByFileWithEachDevicesStatistics()
        Dim target As String = Path.Combine(TempFolder(), "status.htm")
        Dim doc = WithClients(Heartbeats(), Client("Up Box", "127.0.0.1"), Client("Down Box", "offline.invalid"))
        SetSetting(doc, "webmonitorinterval", "0")
        SetSetting(doc, "webmonitorfilepath", target)
        SetSetting(doc, "defaultgraph", "Up Box")
        Dim service = Start(doc)

        Tick(service, 3)

        Assert.True(WaitFor(Function() File.Exists(target) AndAlso File.Exists(target & ".jpg")))
        Dim page As String = File.ReadAllText(target)
        Dim cells As String = "<td align=""right"">{0}</td>" & Environment.NewLine
        Dim upRow As String = "<td align=""left"">Up Box</td>" & Environment.NewLine & "<td align=""left"">127.0.0.1</td>" & Environment.NewLine & "<td align=""left"">127.0.0.1</td>" & Environment.NewLine
        Assert.Matches(Regex.Escape(upRow) & "(<td align=""right""> \d+ms</td>\r?\n){4}" &
                       Regex.Escape(String.Format(cells, " 3") & String.Format(cells, " 3") & String.Format(cells, "0.00%")), page)
        Dim downRow As String = "<td align=""left"">Down Box</td>" & Environment.NewLine & "<td align=""left"">offline.invalid</td>" & Environment.NewLine & "<td align=""left"">Unknown</td>" & Environment.NewLine
        Assert.Matches(Regex.Escape(downRow) & "<td align=""right""> 0: 0: 0: \d+</td>\r?\n" &
                       Regex.Escape(String.Format(cells, " 999999ms") & String.Format(cells, " 999999ms") & String.Format(cells, " 0ms") &
                                                            String.Format(cells, " 3") & String.Format(cells, " 0") & String.Format(cells, " 100%")), page)
        Assert.Contains("src=""" & target & ".jpg""", page)
        Assert.Contains("<td>Graph Focus:</td>" & Environment.NewLine & "<td style=""color:yellow"">Up Box</td>", page)
        Using graph As New Bitmap(target & ".jpg")
            Assert.Equal(741, graph.Width)
            Assert.Equal(100, graph.Height)
        End Using
    End Sub

    <Fact>
    Public Sub PageAndGraphAreUploadedByFtp()
        Dim served As String = TempFolder()
        Dim port As Integer = FreePort()
        Dim doc = WithClients(Heartbeats(), Client("Up Box", "127.0.0.1"))
        SetSetting(doc, "webmonitorinterval", "0")
        SetSetting(doc, "webmonitoruploadmethod", "ftp")
        SetSetting(doc, "webmonitorftpport", port.ToString)
        SetSetting(doc, "webmonitorftpusername", Convert.ToBase64String(Encoding.UTF8.GetBytes("monitor")))
        SetSetting(doc, "webmonitorftppassword", Convert.ToBase64String(Encoding.UTF8.GetBytes("s3cret")))
        SetSetting(doc, "webmonitorftpfilepath", "status.htm")
        Using ftpServer As Process = Process.Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & port & " -w -u monitor -P s3cret -d " & served)
            Try
                Assert.True(WaitFor(Function()
                                        Try
                                            Using probe As New Net.Sockets.TcpClient("127.0.0.1", port)
                                                Return True
                                            End Using
                                        Catch
                                            Return False
                                        End Try
                                    End Function))
                Dim service = Start(doc)

                Tick(service)

                Assert.True(WaitFor(Function() File.Exists(Path.Combine(served, "status.htm.jpg"))))
                Assert.Contains(">Up Box</td>", File.ReadAllText(Path.Combine(served, "status.htm")))
                Assert.Contains("src=""status.htm.jpg""", File.ReadAllText(Path.Combine(served, "status.htm")))
            Finally
                ftpServer.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DeliveryThatFailsGoesToTheErrorLog()
        Dim doc = WithClients(Heartbeats(), Client("Up Box", "127.0.0.1"))
        SetSetting(doc, "webmonitorinterval", "0")
        SetSetting(doc, "webmonitoruploadmethod", "ftp")
        SetSetting(doc, "webmonitorftpport", FreePort().ToString)
        Dim service = Start(doc)

        Tick(service)

        Assert.True(WaitFor(Function() File.ReadAllText(ErrLogPath).Contains("WriteWebMonitor Subroutine Error")))
    End Sub

End Class
