' The jobs of frmMain, run through the form with the driver stand-in from stubs/.
Public Class frmMainTests
    ' Shows the form at the screen's top left, as the program's Sub Main shows it; Load runs here.
    Private Function ShowForm() As frmMain
        Dim form As New frmMain
        ' Placing the form at the screen origin keeps PlotArea on screen, so the capture in
        ' PointsOf reads the form's own pixels and not whatever lies off screen or under another
        ' window.
        form.Location = Point.Empty
        form.Show()
        ' Pumping messages for 300 ms lets Load finish and the first paint reach the screen before
        ' a test inspects the form.
        Pump(300)
        Return form
    End Function

    ''' <summary>
    ''' Runs the message loop on the test thread until the given time has passed, so form timers
    ''' tick and painting happens. It can overrun by one 10 ms sleep plus the time taken by the last
    ''' batch of events.
    ''' </summary>
    Private Sub Pump(ByVal iMilliseconds As Integer)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While clock.ElapsedMilliseconds < iMilliseconds
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ' The points of PlotArea, as read back from the screen, that have the given colour.
    Private Function PointsOf(ByVal form As frmMain, ByVal plotColor As Color) As List(Of Point)
        ' RectangleToScreen turns the client area into screen coordinates. The points returned are
        ' relative to PlotArea's top left, so their X values can be compared with the client
        ' width.
        Dim area As Rectangle = form.PlotArea.RectangleToScreen(form.PlotArea.ClientRectangle)
        Dim points As New List(Of Point)
        Using screen As New Bitmap(area.Width, area.Height)
            Using g As Graphics = Graphics.FromImage(screen)
                g.CopyFromScreen(area.Location, Point.Empty, area.Size)
            End Using
            For x As Integer = 0 To area.Width - 1
                For y As Integer = 0 To area.Height - 1
                    ' Only exact ARGB matches count, so blended or anti-aliased pixels of a nearby
                    ' shade are left out.
                    If screen.GetPixel(x, y).ToArgb() = plotColor.ToArgb() Then points.Add(New Point(x, y))
                Next
            Next
        End Using
        Return points
    End Function

    <Fact>
    Public Sub Start_ShowsWindowReadyToStart()
        Dim form As frmMain = ShowForm()
        Assert.Equal("AIContinuous", form.Text)
        Assert.True(form.cmdStart.Enabled)
        Assert.False(form.cmdStop.Enabled)
        form.cmdExit.PerformClick()
    End Sub

    <Theory>
    <InlineData("ME_DEVICES", "No ME-iDS Devices found in system")>
    <InlineData("ME_AI_STREAMING", "No AI-Streaming sub-device found in system")>
    Public Sub Start_WithoutBoardOrStreaming_ShowsMessageAndEnds(ByVal sVariable As String, ByVal sMessage As String)
        Dim sShown As String = Nothing
        ' Closes the message box that blocks Load, keeping its text (Mono's box holds it in msgbox_text).
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms
                                        If Not TypeOf box Is frmMain Then
                                            sShown = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                            box.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        ' In the stub, ME_DEVICES set to "0" makes meOpen report no boards, and ME_AI_STREAMING
        ' set to "0" makes it report no streaming subdevice. Environment variables are
        ' process-wide, so this setting reaches the driver stub.
        Environment.SetEnvironmentVariable(sVariable, "0")
        Try
            closer.Start()
            Dim form As frmMain = ShowForm()
            Assert.Equal(sMessage, sShown)
            Assert.True(form.IsDisposed)
        Finally
            closer.Dispose()
            ' Setting the variable to Nothing removes it, so later tests get the stub's default of
            ' one board with streaming, even when an assertion here has failed.
            Environment.SetEnvironmentVariable(sVariable, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub StartButton_StartsStreamAndSwapsButtons()
        Dim form As frmMain = ShowForm()
        Dim iData(999) As Integer
        Dim iCount As Integer = 1000
        form.cmdStart.PerformClick()
        Assert.False(form.cmdStart.Enabled)
        Assert.True(form.cmdStop.Enabled)
        Pump(200)
        ' The stub returns ERRNO_NOT_RUNNING unless device 0 has been configured and started, so
        ' success shows that the click did both. iCount is passed in as the buffer size of 1000
        ' and comes back as the number of values written.
        Assert.Equal(ME_ERRNO_SUCCESS, meIOStreamRead(0, 0, &H100002, iData(0), iCount, METAFUNCTION_FLAGS_NONE))
        form.cmdStop.PerformClick()
        form.cmdExit.PerformClick()
    End Sub

    <Fact>
    Public Sub StartButton_WhenAStepFails_ChangesNothing()
        Dim form As frmMain = ShowForm()
        ' Once the session is closed, every stub call that checks the device fails with
        ' ERRNO_NOT_OPEN, so the Start click meets a failing driver call.
        meClose(METAFUNCTION_FLAGS_NONE)
        form.cmdStart.PerformClick()
        Assert.True(form.cmdStart.Enabled)
        Assert.False(form.cmdStop.Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub Streaming_DrawsFourTracesThatWrapAtTheRightEdge()
        Dim form As frmMain = ShowForm()
        Dim iWidth As Integer = form.PlotArea.ClientRectangle.Width
        form.cmdStart.PerformClick()
        Pump(1500)
        For Each plotColor As Color In {Color.Red, Color.Green, Color.Blue}
            Assert.NotEmpty(PointsOf(form, plotColor))
        Next
        ' Besides the write position, white is channel 3's trace, so it takes more than one column.
        Assert.True(PointsOf(form, Color.White).Select(Function(p) p.X).Distinct().Count() > 1)
        ' After about 1.5 s of a 4 s sweep, the trace covers roughly 1.5 / 4 = 37% of the width,
        ' which is under half.
        Assert.True(PointsOf(form, Color.Red).Max(Function(p) p.X) < iWidth / 2)
        ' A sweep takes 4 seconds; after it the trace goes on from the left edge.
        Pump(3300)
        Dim red As List(Of Point) = PointsOf(form, Color.Red)
        Assert.Contains(red, Function(p) p.X < iWidth / 4)
        Assert.Contains(red, Function(p) p.X > iWidth * 3 / 4)
        ' Only the strip of each batch is cleared, so the last sweep stays just ahead of the white line.
        Dim iWritePosition As Integer = PointsOf(form, Color.White).GroupBy(Function(p) p.X).OrderByDescending(Function(c) c.Count()).First().Key
        ' Red found 20 to 60 px ahead of the line can only belong to the previous sweep. Clearing
        ' the whole area on wrap would leave none there.
        Assert.Contains(red, Function(p) p.X > iWritePosition + 20 And p.X < iWritePosition + 60)
        form.cmdStop.PerformClick()
        form.cmdExit.PerformClick()
    End Sub

    <Fact>
    Public Sub StopButton_HaltsDrawingAndStartStreamsAgain()
        Dim form As frmMain = ShowForm()
        form.cmdStart.PerformClick()
        Pump(500)
        form.cmdStop.PerformClick()
        Assert.True(form.cmdStart.Enabled)
        Assert.False(form.cmdStop.Enabled)
        Dim iStopped As Integer = PointsOf(form, Color.Red).Count
        Pump(500)
        ' An unchanged count of red pixels after 500 ms shows that nothing was drawn once the
        ' stream stopped.
        Assert.Equal(iStopped, PointsOf(form, Color.Red).Count)
        form.cmdStart.PerformClick()
        Pump(500)
        Assert.NotEqual(iStopped, PointsOf(form, Color.Red).Count)
        form.cmdStop.PerformClick()
        form.cmdExit.PerformClick()
    End Sub

    <Fact>
    Public Sub Resize_BeforeStart_TracesFillTheNewPlotArea()
        Dim form As frmMain = ShowForm()
        Dim iOldHeight As Integer = form.PlotArea.ClientRectangle.Height
        form.Height += 150
        form.cmdStart.PerformClick()
        Pump(1000)
        Assert.True(form.PlotArea.ClientRectangle.Height > iOldHeight)
        ' Red below the old height shows that the traces are scaled to the resized PlotArea, not
        ' to its size at Load.
        Assert.Contains(PointsOf(form, Color.Red), Function(p) p.Y > iOldHeight)
        Assert.Equal(form.PlotArea.Bottom + 10, form.cmdStart.Top)
        form.cmdStop.PerformClick()
        form.cmdExit.PerformClick()
    End Sub

    <Fact>
    Public Sub ExitButton_WhileStreaming_ClosesSessionAndWindow()
        Dim form As frmMain = ShowForm()
        Dim iNumDevices As Integer
        Dim standardError As IO.TextWriter = Console.Error
        Dim failures As New IO.StringWriter
        form.cmdStart.PerformClick()
        Pump(300)
        form.cmdExit.PerformClick()
        Assert.True(form.IsDisposed)
        ' The timer ends with the window, so no read reaches the closed session and reports failing.
        Console.SetError(failures)
        Pump(300)
        Console.SetError(standardError)
        Assert.Equal("", failures.ToString())
        ' The stub's meQueryNumberDevices fails while no session is open, so a non-success result
        ' shows that Exit closed the session.
        Assert.NotEqual(ME_ERRNO_SUCCESS, meQueryNumberDevices(iNumDevices))
    End Sub
End Class
