Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Drawing
Imports System.Drawing.Imaging

Partial Public Class RalraDor
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' The colour of the ColorTable row with that name. As in DrawGraph, the last matching row wins
    ''' and a missing name gives black.
    ''' </summary>
    Public Function GetColor(ByVal ColorName As String) As Color
        GetColor = Color.FromArgb(0, 0, 0)
        For Each ColorRow As DataRow In ColorTable.Rows
            If ColorRow("Name") = ColorName Then
                GetColor = Color.FromArgb(ColorRow("Red"), ColorRow("Green"), ColorRow("Blue"))
            End If
        Next
    End Function

    ''' <summary>
    ''' The colour of alert level LevelIndex out of LevelCount levels, running evenly from Color1 at
    ''' level 1 to Color2 at the last level. One level gives Color1; 3 levels at level 2 give the half
    ''' blend.
    ''' </summary>
    Public Function GetGradientColor(ByVal Color1 As Color, ByVal Color2 As Color, ByVal LevelCount As Integer, ByVal LevelIndex As Integer) As Color
        If LevelCount < 2 Then Return Color1
        Dim Share As Double = (LevelIndex - 1) / (LevelCount - 1)
        Return Color.FromArgb(CInt(Color1.R + (CInt(Color2.R) - Color1.R) * Share), _
                              CInt(Color1.G + (CInt(Color2.G) - Color1.G) * Share), _
                              CInt(Color1.B + (CInt(Color2.B) - Color1.B) * Share))
    End Function

    ''' <summary>
    ''' One entry in the service's own event log (source RalraDor, log RalraDor Log) for each alert
    ''' or heartbeat change.
    ''' </summary>
    Public Sub LogAdd(ByVal LogTime As DateTime, ByVal LogName As String, ByVal LogAddress As String, ByVal LogStatus As String)
        EventLog.WriteEntry("RalraDor", LogTime.ToString & " " & LogName & " " & LogAddress & " " & LogStatus, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Copies the e-mail account with that name into SendMailInfo: 0 from, 1 to, 2 SMTP server,
    ''' 3 user name, 4 password (decoded), 5 SMTP port.
    ''' </summary>
    Public Sub SetMailInfo(ByVal EmailName As String)
        For Each EmailRow As DataRow In EmailTable.Rows
            If EmailRow("EmailName").ToString = EmailName Then
                SendMailInfo(0) = EmailRow("EmailFrom").ToString
                SendMailInfo(1) = EmailRow("EmailTo").ToString
                SendMailInfo(2) = EmailRow("EmailServer").ToString
                SendMailInfo(3) = EmailRow("EmailUserName").ToString
                SendMailInfo(4) = EmailRow("EmailPassword").ToString
                SendMailInfo(5) = EmailRow("EmailSMTPPort").ToString
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the placeholders of a mail template: %name%, %address%, %time%, %threshold%, %limit%
    ''' and %loss%.
    ''' </summary>
    Public Function ParseString(ByVal Template As String, ByVal MachineName As String, ByVal MachineAddress As String, ByVal AlertTime As DateTime, ByVal Threshold As String, ByVal Limit As String, ByVal Loss As String) As String
        Return Template.Replace("%name%", MachineName).Replace("%address%", MachineAddress).Replace("%time%", AlertTime.ToString) _
            .Replace("%threshold%", Threshold).Replace("%limit%", Limit).Replace("%loss%", Loss)
    End Function

    ''' <summary>
    ''' Runs on its own thread, given a copy of SendMailInfo: sends subject MailInfo(6) and body
    ''' MailInfo(7) from (0) to (1) through the SMTP server (2) on port (5), logging in with (3) and
    ''' (4) when a user name is set.
    ''' </summary>
    Public Sub SendMail(ByVal MailInfo As String())
        Try
            Using Message As New MailMessage(MailInfo(0), MailInfo(1), MailInfo(6), MailInfo(7))
                Using Client As New SmtpClient(MailInfo(2), CInt(MailInfo(5)))
                    If MailInfo(3) <> "" Then
                        Client.Credentials = New NetworkCredential(MailInfo(3), MailInfo(4))
                    End If
                    Client.Send(Message)
                End Using
            End Using
        Catch ex As Exception
            OutputErr("SendMail Subroutine Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on its own thread: writes the status page beside RalraDor.exe with its graph, named as
    ''' the page's img refers to it, then delivers both by file or by FTP. The graph's copy is the
    ''' page's path with .jpg added, which is where that name points.
    ''' </summary>
    Public Sub WriteWebMonitor()
        Try
            File.WriteAllText(WebMonitorInternalFilePath, WebMonitorOutputStr)
            Dim GraphFilePath As String = Path.Combine(Path.GetDirectoryName(WebMonitorInternalFilePath), Path.GetFileName(WebMonitorFileName))
            If WebMonitorGraph Then
                DrawGraph()
                WebMonitorBMP.Save(GraphFilePath, ImageFormat.Jpeg)
            End If
            If UploadMethod = "file" Then
                File.Copy(WebMonitorInternalFilePath, CompleteFileName, True)
                If WebMonitorGraph Then File.Copy(GraphFilePath, CompleteFileName & ".jpg", True)
            ElseIf UploadMethod = "ftp" Then
                Using FtpClient As New WebClient
                    FtpClient.Credentials = New NetworkCredential(FtpUserName, FtpPassword)
                    FtpClient.UploadFile("ftp://" & FtpServer & ":" & FtpPort & "/" & FtpURI, WebMonitorInternalFilePath)
                    If WebMonitorGraph Then FtpClient.UploadFile("ftp://" & FtpServer & ":" & FtpPort & "/" & FtpURI & ".jpg", GraphFilePath)
                End Using
            End If
            OutputErr("WriteWebMonitor Subroutine Complete")
        Catch ex As Exception
            OutputErr("WriteWebMonitor Subroutine Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Ends every running process whose image is that file, so the file can be replaced.
    ''' </summary>
    Public Sub killProcess(ByVal ProcessFileName As String)
        For Each RunningProcess As Process In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(ProcessFileName))
            RunningProcess.Kill()
            RunningProcess.WaitForExit()
        Next
    End Sub

End Class
