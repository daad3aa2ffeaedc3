' Renders a latency graph image for one monitored entry, and holds small helpers for graph file
' names, unhandled-exception logging and filling in missing IP addresses. DrawGraph reads the
' entry at currentRowIndex from PingTable and pulls its history rows from AvgTable into
' right-aligned arrays. It draws bars and optional lines on a working bitmap, scales that into the
' shared WebMonitorBMP, then overlays threshold lines, average lines and scale labels using
' AlertTable and ColorTable. The value 999999 marks an offline sample throughout and is drawn as a
' full-height bar in the offline color. UpdateIPs runs UpdateIPsSub on a background thread, which
' resolves blank PingTable IPs through GetIPfromHostname.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.Threading.SemaphoreSlim
Imports System.Drawing

Partial Public Class RalraDor
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Rebuilds WebMonitorBMP from scratch on each call, and callers read that field afterwards.
    ''' Every failure inside the outer Try is logged through OutputErr. A failure before
    ''' WebMonitorBMP is reassigned leaves the previous image in place.
    ''' </summary>
    Private Sub DrawGraph()
        'only execute subroutine if ping data table has data
        OutputErr("DrawGraph Subroutine Begin")
        ' Index 0 is never graphed. When currentRowIndex is 0 or graphing is off, the whole body
        ' is skipped and only the begin and complete log lines are written.
        If currentRowIndex > 0 And WebMonitorGraph = True Then
            Try
                'Record Row Array
                OutputErr("DrawGraph Subroutine Graph is Required. Begin Graph Table Processing.")
                ' A row of its own: the shared PingTableRow is moved on by the ping timer and UpdateIPs.
                Dim PingTableRow As DataRow = PingTable.Rows(currentRowIndex)

                ' Starts at 1 rather than 0, so the Height / PingMaxLatency scaling below never
                ' divides by zero when every sample is offline or zero.
                Dim PingMaxLatency As Integer = 1
                Dim PingLatencyValidCount As Integer = 0
                Dim PingItemIndex As Integer = 0 'integer counts up from 1 until it equals or exceeds the count for that name in the table in the condition block.
                Dim PingArrayIndex As Integer = 0 'integer used to place entrires into an array
                Dim PingMachineAverageTotal As Integer = 0
                ' The Integer assignment rounds the Double product: AvgSamplesMax 60 with
                ' PingInterval 300 gives 60 * 3.333 = 200 samples.
                Dim PingSamplesPerMSInterval As Integer = AvgSamplesMax * (1000 / PingInterval) 'so for 60 second samples at 1 second interval the PingHistoryArray needs to be set to a length of 60. For 30 seconds at 500ms intervals the PingHistoryArray needs to be set to a length of 60.
                ' A VB array declared with (S) has S + 1 slots, indexes 0 to S. History fills S -
                ' count to S - 1, so slot S stays 0, and the drawing loops map columns only onto 0
                ' to S - 1.
                Dim PingHistoryArray(PingSamplesPerMSInterval) As Integer
                Dim PingHistoryAverageArray(PingSamplesPerMSInterval) As Integer
                Dim PingHistoryDeviationArray(PingSamplesPerMSInterval) As Integer
                ' PingMachineAverage and PingDeviationAverage start at 1, but both are overwritten
                ' below in every case.
                Dim PingMachineAverage As Integer = 1
                Dim PingDeviationTotal As Integer = 0
                Dim PingDeviationAverage As Integer = 1

                ' The first pass only counts this entry's history rows, so the second pass knows
                ' where to start writing. Rows are taken in the table's own row order.
                For Each RowAvg As DataRow In AvgTable.DefaultView.Table.Rows
                    If RowAvg("Name") = PingTableRow("Name") Then PingItemIndex += 1
                Next
                For Each RowAvg As DataRow In AvgTable.DefaultView.Table.Rows
                    If RowAvg("Name") = PingTableRow("Name") Then
                        PingArrayIndex += 1
                        ' Only samples with a valid current value feed the maximum and the two
                        ' totals. An offline row's Avg and AvgDeviation are still stored in their
                        ' own arrays below, but they are not summed.
                        If RowAvg("Curr") <> 999999 Then
                            ' Right-aligns the history. With S = 60 and 45 matching rows, the
                            ' first row lands at 60 - 45 + 0 = 15 and the last at 59, leaving 0 to
                            ' 14 at 0. More matching rows than S push the index below 0, which
                            ' raises an error handled by the outer Catch.
                            PingHistoryArray(PingSamplesPerMSInterval - PingItemIndex + (PingArrayIndex - 1)) = RowAvg("Curr")
                            If RowAvg("Curr") > PingMaxLatency Then PingMaxLatency = RowAvg("Curr")
                            PingMachineAverageTotal += RowAvg("Avg")
                            PingDeviationTotal += RowAvg("AvgDeviation")
                            PingLatencyValidCount += 1
                        Else
                            PingHistoryArray(PingSamplesPerMSInterval - PingItemIndex + (PingArrayIndex - 1)) = 999999
                        End If
                        ' Each series checks its own offline marker apart from Curr, so a row can
                        ' be offline in one array and valid in another.
                        If RowAvg("Avg") <> 999999 Then
                            PingHistoryAverageArray(PingSamplesPerMSInterval - PingItemIndex + (PingArrayIndex - 1)) = RowAvg("Avg")
                        Else
                            PingHistoryAverageArray(PingSamplesPerMSInterval - PingItemIndex + (PingArrayIndex - 1)) = 999999
                        End If
                        If RowAvg("AvgDeviation") <> 999999 Then
                            PingHistoryDeviationArray(PingSamplesPerMSInterval - PingItemIndex + (PingArrayIndex - 1)) = RowAvg("AvgDeviation")
                        Else
                            PingHistoryDeviationArray(PingSamplesPerMSInterval - PingItemIndex + (PingArrayIndex - 1)) = 999999
                        End If
                    End If
                Next
                ' The Double quotient is rounded on assignment: an Avg total of 250 over 3 valid
                ' rows gives 83.33, stored as 83. A zero total or no valid rows gives 0.
                If PingMachineAverageTotal <> 0 And PingLatencyValidCount <> 0 Then
                    PingMachineAverage = PingMachineAverageTotal / PingLatencyValidCount
                Else
                    PingMachineAverage = 0
                End If
                If PingDeviationTotal <> 0 And PingLatencyValidCount <> 0 Then
                    PingDeviationAverage = PingDeviationTotal / PingLatencyValidCount
                Else
                    PingDeviationAverage = 0
                End If


                'Main Drawing Code Below
                If WebMonitorGraph = True Then
                    OutputErr("DrawGraph Subroutine Begin Graph Drawing")
                    'Instantiate Drawing Object
                    Dim GraphBMP As Bitmap
                    ' The working bitmap is at least one pixel per sample wide. With 120 samples
                    ' and a monitor width of 100, it is 120 wide and is squeezed back to 100 when
                    ' copied into WebMonitorBMP.
                    If PingSamplesPerMSInterval > WebMonitorWidth Then
                        GraphBMP = New Bitmap(PingSamplesPerMSInterval, WebMonitorGraphHeight)
                    Else
                        GraphBMP = New Bitmap(WebMonitorWidth, WebMonitorGraphHeight)
                    End If

                    Dim GraphGFX As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(GraphBMP)


                    'Color Variables Setup Section.
                    Dim GraphColorR As Integer = 0
                    Dim GraphColorG As Integer = 0
                    Dim GraphColorB As Integer = 0
                    ' Each of these three scans keeps the last matching row. A name missing from
                    ' ColorTable leaves that color black (0, 0, 0).
                    For Each ColorRow As DataRow In ColorTable.Rows
                        If ColorRow("Name") = "graphcolor" Then
                            GraphColorR = ColorRow("Red")
                            GraphColorG = ColorRow("Green")
                            GraphColorB = ColorRow("Blue")
                        End If
                    Next
                    Dim GraphColor2R As Integer = 0
                    Dim GraphColor2G As Integer = 0
                    Dim GraphColor2B As Integer = 0
                    For Each ColorRow As DataRow In ColorTable.Rows
                        If ColorRow("Name") = "graphcolor2" Then
                            GraphColor2R = ColorRow("Red")
                            GraphColor2G = ColorRow("Green")
                            GraphColor2B = ColorRow("Blue")
                        End If
                    Next
                    Dim OfflineColorR As Integer = 0
                    Dim OfflineColorG As Integer = 0
                    Dim OfflineColorB As Integer = 0
                    For Each ColorRow As DataRow In ColorTable.Rows
                        If ColorRow("Name") = "offlinerow" Then
                            OfflineColorR = ColorRow("Red")
                            OfflineColorG = ColorRow("Green")
                            OfflineColorB = ColorRow("Blue")
                        End If
                    Next
                    ' GraphColor starts as graphcolor but is recolored before every overlay use
                    ' further down. OfflineColor draws the offline bars in all passes.
                    Dim GraphColor As Pen = New System.Drawing.Pen(System.Drawing.Color.FromArgb(GraphColorR, GraphColorG, GraphColorB))
                    Dim OfflineColor As Pen = New System.Drawing.Pen(System.Drawing.Color.FromArgb(OfflineColorR, OfflineColorG, OfflineColorB))


                    'Fill In Black
                    Dim bckgrndbrush As New SolidBrush(Color.Black)
                    GraphGFX.FillRectangle(bckgrndbrush, 0, 0, GraphBMP.Width, GraphBMP.Height)

                    'Pixel By Pixel Render
                    Dim y1 As Integer
                    Dim px As Integer
                    Dim start As Drawing.Point
                    Dim en As Drawing.Point
                    ' Walks columns right to left and maps each one to a sample. With 60 samples
                    ' and width 300, column 299 gives Int(0.2 * 299) = 59 and column 0 gives 0, so
                    ' each sample covers five columns.
                    For n = GraphBMP.Width - 1 To 0 Step -1
                        px = Int((PingSamplesPerMSInterval / GraphBMP.Width) * n)
                        If PingHistoryArray(px) = 999999 Then
                            ' For an offline sample, Height / Max * Max equals Height, so y1 is 0
                            ' and the bar spans the full height.
                            y1 = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingMaxLatency)
                            start = New Point(n, GraphBMP.Height)
                            en = New Point(n, y1)
                            GraphGFX.DrawLine(OfflineColor, start, en)
                        Else
                            Try
                                'Line Drawing
                                y1 = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingHistoryArray(px)) 'works like this (GraphBMP.Height / PingMaxLatency * y)  position on y axis * number of data points on y axis real world data point / real world value of y point
                                ' A zero sample makes y1 equal the height, so start and end would
                                ' coincide, which a LinearGradientBrush does not accept. Moving
                                ' the end one pixel past the bottom keeps the two points apart.
                                If y1 = GraphBMP.Height Then y1 = GraphBMP.Height + 1
                                start = New Point(n, GraphBMP.Height)
                                en = New Point(n, y1)
                                ' The gradient runs from graphcolor at the bar's foot to
                                ' graphcolor2 at its top. Brush and pen are made per column and
                                ' disposed right after, and a failure in one column only skips
                                ' that column.
                                Dim gradientBrush As New Drawing2D.LinearGradientBrush(start, en, Color.FromArgb(GraphColorR, GraphColorG, GraphColorB), Color.FromArgb(GraphColor2R, GraphColor2G, GraphColor2B))
                                gradientBrush.WrapMode = Drawing2D.WrapMode.TileFlipX
                                Dim gradientPen As New Pen(gradientBrush, 1)
                                gradientPen.StartCap = Drawing2D.LineCap.Round
                                gradientPen.EndCap = Drawing2D.LineCap.Round
                                GraphGFX.DrawLine(gradientPen, start, en)
                                gradientBrush.Dispose()
                                gradientPen.Dispose()

                            Catch
                            End Try
                        End If

                    Next

                    'Line Drawing
                    If GraphType = "Line" Or GraphType = "Bar and Line" Then
                        ' Int(S / W * W - 1) is S - 1, the newest sample, so the first segment
                        ' starts from that sample's height.
                        Dim pxLast As Integer = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingHistoryArray(Int((PingSamplesPerMSInterval / GraphBMP.Width * GraphBMP.Width) - 1))) 'working tangent (top of the last bar no vertical line)
                        ' The width comes from GraphLineThickness, and the AliceBlue default is
                        ' replaced at once by the graphline color.
                        Dim pn As Pen = New Pen(System.Drawing.Color.AliceBlue, GraphLineThickness)
                        pn.Color = GetColor("graphline")

                        ' Steps one sample's width at a time: width 300 and 60 samples give a step
                        ' of -5, visiting 299, 294 and so on down to 4. Each segment joins the
                        ' previous sample's point, one step to the right, to the current one. On
                        ' the first pass that previous point lies past the right edge.
                        For n = GraphBMP.Width - 1 To 0 Step -GraphBMP.Width / PingSamplesPerMSInterval
                            px = Int((PingSamplesPerMSInterval / GraphBMP.Width) * n)

                            ' Offline samples get a full-height bar in this pass too and leave
                            ' pxLast untouched, so the next segment joins back to the last online
                            ' point.
                            If PingHistoryArray(px) = 999999 Then
                                y1 = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingMaxLatency)
                                start = New Point(Int(n), GraphBMP.Height)
                                en = New Point(Int(n), y1)
                                GraphGFX.DrawLine(OfflineColor, start, en)
                            Else
                                Try
                                    'Line Drawing
                                    y1 = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingHistoryArray(px)) 'works like this (GraphBMP.Height / PingMaxLatency * y)  position on y axis * number of data points on y axis real world data point / real world value of y point
                                    start = New Point(Int(n + (GraphBMP.Width / PingSamplesPerMSInterval)), pxLast)
                                    ' The end point sits one pixel below the computed top, and
                                    ' pxLast stores the same value so that consecutive segments
                                    ' meet.
                                    en = New Point(Int(n), y1 + 1)
                                    ' Anti-aliasing switched on here stays on for all later
                                    ' drawing on GraphGFX, including the average and deviation
                                    ' lines.
                                    GraphGFX.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                    GraphGFX.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                                    GraphGFX.DrawLine(pn, start, en)
                                    pxLast = y1 + 1

                                Catch
                                End Try
                            End If
                        Next
                        pn.Dispose()
                    End If
                    'line rendering. should always be second line on the graph
                    If GraphMachineMovingAverage = True Then
                        ' Uses the same stepping and joining as the latency line, but over
                        ' PingHistoryAverageArray. Its offline marker comes from the Avg column.
                        Dim pxLast As Integer = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingHistoryAverageArray(Int((PingSamplesPerMSInterval / GraphBMP.Width * GraphBMP.Width) - 1))) 'working tangent (top of the last bar no vertical line)
                        Dim pn As Pen = New Pen(System.Drawing.Color.AliceBlue, GraphLineThickness)
                        pn.Color = GetColor("graphmachineaverageline")

                        For n = GraphBMP.Width - 1 To 0 Step -GraphBMP.Width / PingSamplesPerMSInterval
                            px = Int((PingSamplesPerMSInterval / GraphBMP.Width) * n)

                            If PingHistoryAverageArray(px) = 999999 Then
                                y1 = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingMaxLatency)
                                start = New Point(Int(n), GraphBMP.Height)
                                en = New Point(Int(n), y1)
                                GraphGFX.DrawLine(OfflineColor, start, en)
                            Else
                                Try
                                    'Line Drawing
                                    y1 = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingHistoryAverageArray(px)) 'works like this (GraphBMP.Height / PingMaxLatency * y)  position on y axis * number of data points on y axis real world data point / real world value of y point
                                    start = New Point(Int(n + (GraphBMP.Width / PingSamplesPerMSInterval)), pxLast)
                                    en = New Point(Int(n), y1 + 1)
                                    GraphGFX.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                    GraphGFX.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                                    GraphGFX.DrawLine(pn, start, en)
                                    pxLast = y1 + 1

                                Catch
                                End Try
                            End If
                        Next
                        pn.Dispose()
                    End If

                    'line rendering. should always be second line on the graph
                    If GraphDeviationMovingAverage = True Then
                        ' Uses the same stepping and joining again, over
                        ' PingHistoryDeviationArray, whose offline marker comes from the
                        ' AvgDeviation column.
                        Dim pxLast As Integer = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingHistoryDeviationArray(Int((PingSamplesPerMSInterval / GraphBMP.Width * GraphBMP.Width) - 1))) 'working tangent (top of the last bar no vertical line)
                        Dim pn As Pen = New Pen(System.Drawing.Color.AliceBlue, GraphLineThickness)
                        pn.Color = GetColor("graphdeviationaverageline")

                        For n = GraphBMP.Width - 1 To 0 Step -GraphBMP.Width / PingSamplesPerMSInterval
                            px = Int((PingSamplesPerMSInterval / GraphBMP.Width) * n)

                            If PingHistoryDeviationArray(px) = 999999 Then
                                y1 = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingMaxLatency)
                                start = New Point(Int(n), GraphBMP.Height)
                                en = New Point(Int(n), y1)
                                GraphGFX.DrawLine(OfflineColor, start, en)
                            Else
                                Try
                                    'Line Drawing
                                    y1 = GraphBMP.Height - (GraphBMP.Height / PingMaxLatency * PingHistoryDeviationArray(px)) 'works like this (GraphBMP.Height / PingMaxLatency * y)  position on y axis * number of data points on y axis real world data point / real world value of y point
                                    start = New Point(Int(n + (GraphBMP.Width / PingSamplesPerMSInterval)), pxLast)
                                    en = New Point(Int(n), y1 + 1)
                                    GraphGFX.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                    GraphGFX.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                                    GraphGFX.DrawLine(pn, start, en)
                                    pxLast = y1 + 1

                                Catch
                                End Try
                            End If
                        Next
                        pn.Dispose()
                    End If


                    'Scale Text, Average Lines, and Latency Level Highlight Lines
                    WebMonitorBMP = New Bitmap(WebMonitorWidth, WebMonitorGraphHeight)
                    Dim bmpGFX As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(WebMonitorBMP)

                    bmpGFX.DrawImage(GraphBMP, 0, 0, WebMonitorBMP.Width, WebMonitorBMP.Height)
                    Dim LabelFont As New Font("Segoe UI", 8)

                    Dim GraphAlertCount As Integer = 0
                    Dim GraphAlertIndex As Integer = 0
                    ' Row 0 of AlertTable is skipped here. The count covers every visual latency
                    ' alert for this entry, including those above the chart, and gives
                    ' GetGradientColor its range.
                    For AlertRowIndex As Integer = 1 To AlertTable.Rows.Count - 1
                        AlertTableRow = AlertTable.Rows(AlertRowIndex)
                        If AlertTableRow("Name") = PingTableRow("Name") And AlertTableRow("Type") = "latency" And AlertTableRow("Action") = "visual" Then
                            GraphAlertCount += 1
                        End If
                    Next

                    'Sort the threshold so that the line draws correctly from lowerst threashold to highest. Without this there's chance for the wrong order. Depending on how the original table loaded the information.
                    For AlertRowIndex As Integer = 1 To AlertTable.Rows.Count - 1
                        AlertTableRow = AlertTable.Rows(AlertRowIndex)
                        ' ThresholdInt gives the view an integer column to sort on. Int truncates,
                        ' so a threshold of 12.7 sorts as 12.
                        AlertTableRow("ThresholdInt") = Int(AlertTableRow("Threshold"))
                    Next
                    ' DefaultView is the table's shared view, so the sort set here stays on
                    ' AlertTable.DefaultView for any other code that reads it.
                    Dim alertView As DataView = AlertTable.DefaultView
                    alertView.Sort = "ThresholdInt"


                    ' Walks the sorted view, so GraphAlertIndex counts matching alerts from the
                    ' lowest threshold to the highest and each gets its own step between the two
                    ' latency colors.
                    For AlertRowIndex As Integer = 0 To alertView.Count - 1
                        Dim AlertRowView As DataRowView = alertView(AlertRowIndex)

                        If AlertRowView("Name") = PingTableRow("Name") And AlertRowView("Type") = "latency" And AlertRowView("Action") = "visual" Then
                            GraphAlertIndex += 1
                            If PingMaxLatency > AlertRowView("Threshold") Then ' this prevents levels that are higher than the chart from being drawn
                                GraphColor.Color = GetGradientColor(GetColor("latency1row"), GetColor("latency2row"), GraphAlertCount, GraphAlertIndex)
                                ' Uses the same scaling as the bars, on the monitor-size bitmap:
                                ' height 100, max 50 and threshold 30 give y = 100 - 2 * 30 = 40.
                                ' The label sits 50 pixels from the right edge and 13 above the
                                ' line.
                                start = New Point(0, WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * AlertRowView("Threshold")))
                                en = New Point(WebMonitorBMP.Width, WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * AlertRowView("Threshold")))
                                bmpGFX.DrawLine(GraphColor, start, en)
                                bmpGFX.DrawString(Str(AlertRowView("Threshold")) & "ms", LabelFont, GraphColor.Brush, WebMonitorBMP.Width - 50, (WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * AlertRowView("Threshold"))) - 13)
                            End If
                        End If
                    Next

                    ' Drawn only when the average is below the chart's top, with its label 60
                    ' pixels from the right edge. PingMachineAverage is the mean of the stored Avg
                    ' values of valid rows, not of Curr.
                    If GraphMachineAverage And PingMaxLatency > PingMachineAverage Then
                        'Draw average Line.
                        GraphColor.Color = GetColor("graphmachineaverageline")
                        start = New Point(0, WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * PingMachineAverage)) 'subtract from graph height so the bottom of the picture is 0 instead of the tx,ty in the graph space
                        en = New Point(WebMonitorBMP.Width, WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * PingMachineAverage))
                        bmpGFX.DrawLine(GraphColor, start, en)
                        bmpGFX.DrawString("Avg" & Str(PingMachineAverage) & "ms", LabelFont, GraphColor.Brush, WebMonitorBMP.Width - 60, (WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * PingMachineAverage) - 13))
                    End If

                    ' Drawn only when the mean AvgDeviation of valid rows is below the chart's
                    ' top, with its label 65 pixels from the right edge.
                    If GraphDeviationAverage And PingMaxLatency > PingDeviationAverage Then
                        'Draw average Line.
                        GraphColor.Color = GetColor("graphdeviationaverageline")
                        start = New Point(0, WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * PingDeviationAverage)) 'subtract from graph height so the bottom of the picture is 0 instead of the tx,ty in the graph space
                        en = New Point(WebMonitorBMP.Width, WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * PingDeviationAverage))
                        bmpGFX.DrawLine(GraphColor, start, en)
                        bmpGFX.DrawString("DevAvg" & Str(PingDeviationAverage) & "ms", LabelFont, GraphColor.Brush, WebMonitorBMP.Width - 65, (WebMonitorBMP.Height - ((WebMonitorBMP.Height / PingMaxLatency) * PingDeviationAverage) - 13))
                    End If

                    'draw max latency in small lettering on the left of the graph
                    GraphColor.Color = GetColor("normaltext")
                    ' The scale labels mark the maximum at the top left and 0ms 13 pixels above
                    ' the bottom, matching the ends of the bar scaling.
                    bmpGFX.DrawString(Str(PingMaxLatency) & "ms", LabelFont, GraphColor.Brush, 0, 0)
                    bmpGFX.DrawString("0ms", LabelFont, GraphColor.Brush, 0, WebMonitorBMP.Height - 13)
                    ' Everything made in this pass is released here except WebMonitorBMP, which is
                    ' the result.
                    LabelFont.Dispose()
                    bmpGFX.Dispose()
                    GraphGFX.Dispose()
                    GraphBMP.Dispose()
                    GraphColor.Dispose()
                    OfflineColor.Dispose()
                    bckgrndbrush.Dispose()

                End If
            Catch ex As Exception
                ' Any exception from the steps above ends the drawing here, so WebMonitorBMP may
                ' hold an image that was only partly drawn.
                OutputErr("DrawGraph Subroutine Error Line: " & Err.Erl & " Description: " & Err.GetException.Message)
            End Try
        End If

        OutputErr("DrawGraph Subroutine Complete")
    End Sub

    ''' <summary>
    ''' Walks from the end, prepending characters until it meets a backslash, then appends .jpg:
    ''' C:\logs\server1 gives server1.jpg. A name with no backslash is used whole, and an empty
    ''' string or a trailing backslash gives just .jpg.
    ''' </summary>
    Private Function GetGraphFileNameFromFilePath(ByVal FullFilePath As String) As String
        Dim PotentialGraphFileName As String = ""
        For i = FullFilePath.Length - 1 To 0 Step -1
            If Not FullFilePath.Substring(i, 1) = "\" Then
                PotentialGraphFileName = FullFilePath.Substring(i, 1) & PotentialGraphFileName
            Else
                Return PotentialGraphFileName & ".jpg"
            End If
        Next
        Return PotentialGraphFileName & ".jpg"
    End Function

    ''' <summary>
    ''' Uses the same backward walk, but splits on a forward slash: a/b/status gives status.jpg.
    ''' </summary>
    Private Function GetGraphFileNameFromURI(ByVal FullFilePath As String) As String
        Dim PotentialGraphFileName As String = ""
        For i = FullFilePath.Length - 1 To 0 Step -1
            If Not FullFilePath.Substring(i, 1) = "/" Then
                PotentialGraphFileName = FullFilePath.Substring(i, 1) & PotentialGraphFileName
            Else
                Return PotentialGraphFileName & ".jpg"
            End If
        Next
        Return PotentialGraphFileName & ".jpg"
    End Function

    ''' <summary>
    ''' The signature matches an UnhandledExceptionEventHandler. It only logs the message, which
    ''' does not stop the process from ending on an unhandled exception.
    ''' </summary>
    Public Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        Dim e As Exception = CType(args.ExceptionObject, Exception)
        OutputErr("MyHandler caught : " + e.Message)
    End Sub

    ''' <summary>
    ''' Returns at once: the lookup runs on a new background thread at below-normal priority, so it
    ''' does not hold the process open. oOutputThread is overwritten on every call, and only a
    ''' failure to start the thread is caught here.
    ''' </summary>
    Sub UpdateIPs()
        oOutputThread = New Thread(AddressOf UpdateIPsSub)
        Try
            With oOutputThread
                .Name = Now.ToString & "UpdateIPsSub"
                .Priority = ThreadPriority.BelowNormal
                .IsBackground = True
                .Start()
            End With
        Catch ex As Exception
            OutputErr("UpdateIPs caught : " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fills in an IP only where it is DBNull or empty. Rows already set, including those holding
    ''' Unknown from a failed lookup, are left alone, so a failed name is not retried by later
    ''' calls.
    ''' </summary>
    Sub UpdateIPsSub()
        ' Row 0 is skipped, as in DrawGraph. A row of its own, so the ping timer's shared
        ' PingTableRow is not moved under it.
        Dim PingTableRow As DataRow
        For i = 1 To PingTable.Rows.Count - 1
            PingTableRow = PingTable.Rows(i)
            ' The DBNull test comes first because comparing DBNull to a string in the ElseIf would
            ' throw.
            If PingTableRow("IP") Is DBNull.Value Then
                PingTableRow("IP") = GetIPfromHostname(PingTableRow("Address"))
            ElseIf PingTableRow("IP") = "" Then
                PingTableRow("IP") = GetIPfromHostname(PingTableRow("Address"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first address DNS gives for the name. Any failure, including an empty address
    ''' list, yields the text Unknown instead of an exception.
    ''' </summary>
    Public Function GetIPfromHostname(ByVal input As String) As String
        Try
            GetIPfromHostname = Dns.GetHostByName(input).AddressList(0).ToString
        Catch ex As Exception
            GetIPfromHostname = "Unknown"
        End Try
    End Function
End Class
