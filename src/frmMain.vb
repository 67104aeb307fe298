Option Strict Off
Option Explicit On
Imports System.Threading

Friend Class frmMain
	Inherits System.Windows.Forms.Form
    'This sample performs streaming using timer
    'Streaming at 400 Hz using a timer works
    'on Intel Pentium 4 machines at 1.8 Ghz and up
    'This sample may not work on slower machines
    'due to timer jitter

    ' device & subdevice numbers used in this program
    Dim giDeviceNumber As Integer
    Dim giSubdeviceNumber As Integer

    Dim gdADCFrequency As Double

    ' This variable controls the number of seconds shown in the time
    ' domain.

    Dim gdWindowWidth As Double

    ' This variable keeps track of the current x position within the plot
    ' window
    Dim gdCurrentXPix As Double
    Dim gdXPixIncrement As Double
    Dim gdYPixelFactor As Double
    Dim giLastXPixel As Integer
    ''' <summary>
    ''' -1 marks no previous point for that channel.
    ''' </summary>
    Dim giLastYPixel(3) As Integer
    Dim glPlotColor(3) As Color

    ''' <summary>
    ''' This flag is written on the UI thread and read by the timer thread in PlotData.
    ''' </summary>
    Dim gbDrawPlot As Boolean

    Dim giBuffer(999) As Integer

    ' timer object
    Dim gTimerDelegate As TimerCallback
    Dim gTimer As Threading.Timer
    ' Held by each timer callback and by Resize while it resets the plot state, so they take turns.
    Dim gPlotLock As New Object
    Dim giDigitalMax As Integer

    ' This routine displays the data that was received from the AI stream.
    ' The raw values of the four channels are scaled to the height of the
    ' plot and drawn from left to right, wrapping around at the right edge.

    Public Sub PlotData(ByRef piData() As Integer, ByVal lNumberOfData As Integer)
        ' This is a Single because it goes negative after a wrap.
        Dim sngLastXPixel As Single
		Dim lNumberOfPoints As Integer
        Dim piYPixel As Integer
        Dim piXPixel As Integer
        Dim dCurrentXPix As Double

        Dim g As Graphics
        Dim lStartPlotPoint, lEndPlotPoint As Integer
        Dim brush As SolidBrush
        Dim iChannel As Integer
        Dim iPoint As Integer
        Dim plotPen As Pen

        Debug.WriteLine(String.Format("PlotData Called - lNumberOfData: {0}", lNumberOfData))

        If gbDrawPlot = False Then
            Exit Sub
        End If

        ' Plot the data
        lNumberOfPoints = lNumberOfData / 4

        ' we plot all 4 channels in one graph

        If lNumberOfPoints < 1 Then
            Exit Sub
        End If

        g = PlotArea.CreateGraphics()
        brush = New SolidBrush(Color.Black)
        lStartPlotPoint = giLastXPixel + 1
        lEndPlotPoint = gdCurrentXPix + (lNumberOfPoints * gdXPixIncrement)
        ' Clear the strip this batch will cover before drawing. If it passes the right edge, clear
        ' to the edge and then clear again from the left.
        If lEndPlotPoint > lStartPlotPoint Then
            If lEndPlotPoint > PlotArea.ClientRectangle.Width Then
                g.DrawRectangle(Pens.Black, lStartPlotPoint, 0, PlotArea.ClientRectangle.Width, PlotArea.ClientRectangle.Height)
                g.FillRectangle(brush, lStartPlotPoint, 0, PlotArea.ClientRectangle.Width, PlotArea.ClientRectangle.Height)
                ' Continue plots at the left side of the window.
                lStartPlotPoint = 0
                lEndPlotPoint -= PlotArea.ClientRectangle.Width
            End If
            g.DrawRectangle(Pens.Black, lStartPlotPoint, 0, lEndPlotPoint + 1 - lStartPlotPoint, PlotArea.ClientRectangle.Height)
            g.FillRectangle(brush, lStartPlotPoint, 0, lEndPlotPoint + 1 - lStartPlotPoint, PlotArea.ClientRectangle.Height)
        End If
        brush.Dispose()

        ' Each channel restarts from the saved position so all four traces cover the same x range.
        ' The x advance does not depend on the channel, so the values left after the last channel
        ' are kept.
        For iChannel = 0 To 3
            plotPen = New Pen(glPlotColor(iChannel))
            sngLastXPixel = giLastXPixel
            dCurrentXPix = gdCurrentXPix
            For iPoint = 0 To lNumberOfPoints - 1
                piXPixel = CInt(dCurrentXPix)
                ' Samples arrive interleaved, one per channel in each group of four, so channel n
                ' of point p is at index n + 4p. Raw 0 lands 10 pixels from the top and larger
                ' values plot lower.
                piYPixel = CInt(gdYPixelFactor * piData(iChannel + iPoint * 4)) + 10

                ' Stop and Resize clear this flag, which ends drawing mid-batch without saving the
                ' position.
                If gbDrawPlot = False Then
                    plotPen.Dispose()
                    g.Dispose()
                    Exit Sub
                End If

                ' draw the next line segment
                If sngLastXPixel <> piXPixel Or giLastYPixel(iChannel) <> piYPixel Then
                    ' -1 means there is no previous point, which is the case after Load or Resize,
                    ' so the first point starts a trace without a line.
                    If sngLastXPixel <> -1 Then
                        g.DrawLine(plotPen, sngLastXPixel, giLastYPixel(iChannel), piXPixel, piYPixel)
                    End If
                    giLastYPixel(iChannel) = piYPixel
                    sngLastXPixel = piXPixel
                End If

                ' If we reach the end of the screen we wrap around to the left side
                dCurrentXPix = dCurrentXPix + gdXPixIncrement
                If CInt(dCurrentXPix) > PlotArea.ClientRectangle.Width Then
                    dCurrentXPix -= PlotArea.ClientRectangle.Width
                    ' The last x is shifted by the same width, so the next segment starts just
                    ' left of 0 instead of being drawn back across the screen.
                    sngLastXPixel -= PlotArea.ClientRectangle.Width
                End If
            Next
            plotPen.Dispose()
        Next

        gdCurrentXPix = dCurrentXPix
        giLastXPixel = CInt(sngLastXPixel)
        Debug.WriteLine("Exit PlotData")
        ' This white line marks the write position. The next call clears from giLastXPixel + 1,
        ' which erases it.
        g.DrawLine(Pens.White, giLastXPixel + 1, 0, giLastXPixel + 1, PlotArea.ClientRectangle.Height)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' This runs on a System.Threading.Timer thread every 100 ms, not on the UI thread. Requesting
    ''' at most 1000 values (250 per channel) is ample: 100 scans/s × 4 channels × 0.1 s is about 40
    ''' values per tick.
    ''' </summary>
    Public Sub ReadData(ByVal stateInfo As Object)
        Dim iNumPoints As Integer
        Dim iData(999) As Integer
        Debug.WriteLine("Enter ReadData")
        iNumPoints = 1000
        SyncLock gPlotLock
            meIOStreamRead(giDeviceNumber, giSubdeviceNumber, &H100002, iData(0), iNumPoints, METAFUNCTION_FLAGS_NONE)
            If iNumPoints > 0 Then PlotData(iData, iNumPoints)
        End SyncLock
    End Sub

    Private Sub cmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExit.Click
        Dim iRetVal As Integer
        ' As in Stop, end the timer and any drawing before the session and the window close.
        If gTimer IsNot Nothing Then gTimer.Dispose()
        gbDrawPlot = False
        iRetVal = meClose(METAFUNCTION_FLAGS_NONE)
        Me.Close()
    End Sub


	''' <summary>
	''' Each setup step jumps to Done on failure. In that case no timer is created and the buttons
	''' stay unchanged.
	''' </summary>
	Private Sub cmdStart_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdStart.Click
        Dim iStartTicksLow As Integer
        Dim iStartTicksHigh As Integer

        Dim iScanStartTicksLow As Integer
        Dim iScanStartTicksHigh As Integer
        Dim iRetVal As Integer
        Dim configList() As meIOStreamConfig_t
        Dim iConvStartTicksLow As Integer
        Dim iConvStartTicksHigh As Integer
        Dim pattern() As Byte
        Dim dFreq As Double
        ReDim pattern(3)
        Dim dAdctime As Double
        Dim iMinMaxConfig As Integer
        Dim dSamplingMin As Double
        Dim dSamplingMax As Double

        ' Define acquisition start time
        iStartTicksLow = 0
        iStartTicksHigh = 0
        dAdctime = 0
        iRetVal = meIOStreamTimeToTicks(giDeviceNumber, _
        giSubdeviceNumber, &HA0001, _
        dAdctime, iStartTicksLow, iStartTicksHigh, METAFUNCTION_FLAGS_NONE)
        If iRetVal <> ME_ERRNO_SUCCESS Then
            GoTo Done
        End If

        'Set up scan start frequency
        dFreq = gdADCFrequency
        iScanStartTicksLow = 0
        iScanStartTicksHigh = 0
        iRetVal = meIOStreamFrequencyToTicks(giDeviceNumber, _
        giSubdeviceNumber, &HA0002, dFreq, iScanStartTicksLow, _
        iScanStartTicksHigh, METAFUNCTION_FLAGS_NONE)
        If iRetVal <> ME_ERRNO_SUCCESS Then
            GoTo Done
        End If

        ' Define conversion start time
        iConvStartTicksLow = 0
        iConvStartTicksHigh = 0
        dAdctime = 0
        iRetVal = meIOStreamTimeToTicks(giDeviceNumber, _
        giSubdeviceNumber, &HA0003, _
        dAdctime, iConvStartTicksLow, iConvStartTicksHigh, METAFUNCTION_FLAGS_NONE)
        If iRetVal <> ME_ERRNO_SUCCESS Then
            GoTo Done
        End If

        ' measure -8 to 8 Volts
        dSamplingMin = -8
        dSamplingMax = 8
        iRetVal = meQueryRangeByMinMax(giDeviceNumber, _
            giSubdeviceNumber, &H170001, _
            dSamplingMin, dSamplingMax, giDigitalMax, iMinMaxConfig)
        If iRetVal <> ME_ERRNO_SUCCESS Then
            GoTo Done
        End If
        ' PlotData takes channel n from index n of each group of four, so this list must keep its
        ' length of 4 and this order.
        ReDim configList(3)

        configList(0).iChannel = 0
        configList(0).iStreamConfig = iMinMaxConfig
        configList(0).iRef = &H50001
        configList(0).iFlags = METAFUNCTION_FLAGS_NONE

        configList(1).iChannel = 1
        configList(1).iStreamConfig = iMinMaxConfig
        ' INTERMAX has 1 Mohm input impedance at gain 1
        configList(1).iRef = &H50001
        configList(1).iFlags = METAFUNCTION_FLAGS_NONE

        configList(2).iChannel = 2
        configList(2).iStreamConfig = iMinMaxConfig
        ' INTERMAX has 1 Mohm input impedance at gain 1
        configList(2).iRef = &H50001
        configList(2).iFlags = METAFUNCTION_FLAGS_NONE

        configList(3).iChannel = 3
        configList(3).iStreamConfig = iMinMaxConfig
        ' INTERMAX has 1 Mohm input impedance at gain 1
        configList(3).iRef = &H50001
        configList(3).iFlags = METAFUNCTION_FLAGS_NONE

        ' setup AIN
        Dim trigger As New meIOStreamTrigger
        trigger.Initialize()
        trigger.iAcqStartTrigType = &H80001
        trigger.iScanStartTrigType = &H80009
        trigger.iConvStartTrigType = &H80009

        trigger.iAcqStartTrigChan = &H70001
        trigger.iAcqStartTicksLow = iStartTicksLow
        trigger.iAcqStartTicksHigh = iStartTicksHigh

        trigger.iScanStartTicksLow = iScanStartTicksLow
        trigger.iScanStartTicksHigh = iScanStartTicksHigh

        trigger.iConvStartTicksLow = iConvStartTicksLow
        trigger.iConvStartTicksHigh = iConvStartTicksHigh
        trigger.iFlags = METAFUNCTION_FLAGS_NONE


        iRetVal = meIOStreamConfig(giDeviceNumber, _
           giSubdeviceNumber, configList(0), 4, trigger, 4, METAFUNCTION_FLAGS_NONE)
        If iRetVal <> ME_ERRNO_SUCCESS Then
            GoTo Done
        End If

        'start streaming
        Dim startList As New meIOStreamStart_t

        startList.iDevice = giDeviceNumber
        startList.iSubdevice = giSubdeviceNumber
        startList.iStartMode = &H120001
        startList.iTimeOut = 5
        startList.iFlags = METAFUNCTION_FLAGS_NONE
        startList.iErrno = ME_ERRNO_SUCCESS
        iRetVal = meIOStreamStart(startList, 1, METAFUNCTION_FLAGS_NONE)

        If iRetVal <> ME_ERRNO_SUCCESS Then
            GoTo Done
        End If

        ' The timer is created only after the stream has started. The first read comes after 100
        ' ms and then every 100 ms.
        gTimer = New Threading.Timer(gTimerDelegate, Me, 100, 100)

        gbDrawPlot = True

        cmdStart.Enabled = False
        cmdStop.Enabled = True

Done:

	End Sub
	
	Private Sub cmdStop_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdStop.Click
        Dim iRetVal As Integer

        ' Dispose the timer before stopping the stream so no further reads are issued. Clearing
        ' the flag also ends a PlotData call that is still drawing.
        gTimer.Dispose()
        gbDrawPlot = False

        Dim stopList As New meIOStreamStop_t

        stopList.iDevice = giDeviceNumber
        stopList.iSubdevice = giSubdeviceNumber
        stopList.iStopMode = &H130001
        stopList.iFlags = METAFUNCTION_FLAGS_NONE
        stopList.iErrno = ME_ERRNO_SUCCESS
        iRetVal = meIOStreamStop(stopList, 1, METAFUNCTION_FLAGS_NONE)

        If iRetVal <> ME_ERRNO_SUCCESS Then
            ' Can't stop the stream.
            Exit Sub
        End If

        cmdStart.Enabled = True
        cmdStop.Enabled = False


    End Sub

    ''' <summary>
    ''' Opens the session, takes the first device of type &amp;H1B0001 that has the requested
    ''' subdevice, and sets the plot scales.
    ''' </summary>
    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim iDeviceNumber As Integer
        Dim iRetVal As Integer
        Dim iNumDevices As Integer
        Dim iRes As Integer
        Dim iNumEntries As Integer
        Dim iNumOutChans As Integer
        Dim iNumInChans As Integer
        Dim iDevType As Integer
        Dim lScreenW As Integer
        Dim lScreenH As Integer
        Dim lPlotMidY As Integer

        ' This delegate must exist before cmdStart_Click creates the timer.
        gTimerDelegate = AddressOf ReadData

        ' -1 means not found, and it is checked after the device loop.
        giDeviceNumber = -1
        giSubdeviceNumber = -1

        ' Set the desired error handling for the session.
        meErrorSetDefaultProc(&H20002)

        ' Open the session.
        iRetVal = meOpen(METAFUNCTION_FLAGS_NONE)
        If iRetVal <> ME_ERRNO_SUCCESS Then
            ' Session can't be opened.
            GoTo Done
        End If
        ' Determine the Valid ME-iDS Devices Connected
        iRetVal = meQueryNumberDevices(iNumDevices)
        If iRetVal <> ME_ERRNO_SUCCESS Then
            ' Number of devices can't be determined.
            GoTo Done
        End If
        ' No ME-iDS Devices Connected Situation
        If iNumDevices = 0 Then
            MessageBox.Show("No ME-iDS Devices found in system")
            iRetVal = meClose(METAFUNCTION_FLAGS_NONE)
            Me.Close()
            Exit Sub
        End If

        'Find a matching device, go through all devices
        For iDeviceNumber = 0 To iNumDevices - 1
            iRetVal = meQueryInfoDevice(iDeviceNumber, iRes, iNumEntries, iNumInChans, iNumOutChans, _
                           lPlotMidY, lScreenW, lScreenH, iDevType)
            If iDevType = &H1B0001 Then
                iRetVal = meQuerySubdeviceByType(iDeviceNumber, _
                        0, &H180002, _
                        &H190002, giSubdeviceNumber)
                If iRetVal = ME_ERRNO_SUCCESS Then
                    giDeviceNumber = iDeviceNumber
                    Exit For
                End If
            End If
        Next


        ' Verify that at least one device was found.

        If giSubdeviceNumber = -1 Then
            ' No AI streaming subdevice
            MessageBox.Show("No AI-Streaming sub-device found in system")
            iRetVal = meClose(METAFUNCTION_FLAGS_NONE)
            Me.Close()
            Exit Sub
        End If


        gdADCFrequency = 100
        gdWindowWidth = 4
        giDigitalMax = 65536
        glPlotColor(0) = Color.Red
        glPlotColor(1) = Color.Green
        glPlotColor(2) = Color.Blue
        glPlotColor(3) = Color.White

        gdCurrentXPix = 0
        ' Pixels per scan, chosen so the window holds gdWindowWidth seconds. For example, a width
        ' of 399 gives 400 / 4 / 100 = 1 pixel per scan.
        gdXPixIncrement = (PlotArea.ClientRectangle.Width + 1) / gdWindowWidth / gdADCFrequency

        ' 20 pixels are held back for the top and bottom margins. With a height of 329, the factor
        ' is 310 / 65536 ≈ 0.00473, so a raw value of 32768 plots at y ≈ 157 + 10.
        gdYPixelFactor = (PlotArea.ClientRectangle.Height + 1 - 20) / giDigitalMax

        giLastXPixel = -1
        giLastYPixel(0) = -1
        giLastYPixel(1) = -1
        giLastYPixel(2) = -1
        giLastYPixel(3) = -1

        cmdStart.Enabled = True
        cmdStop.Enabled = False
        gbDrawPlot = False

        Exit Sub
Done:


    End Sub

    Private Sub frmMain_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        Dim g As Graphics
        Dim brush As SolidBrush

        ' Pause drawing while the layout and scales change, so PlotData does not use the old
        ' sizes.
        gbDrawPlot = False

        g = PlotArea.CreateGraphics()
        brush = New SolidBrush(Color.Black)
        g.DrawRectangle(Pens.Black, 0, 0, PlotArea.ClientRectangle.Width, PlotArea.ClientRectangle.Height)
        g.FillRectangle(brush, 0, 0, PlotArea.ClientRectangle.Width, PlotArea.ClientRectangle.Height)
        g.Dispose()
        brush.Dispose()

        PlotArea.Top = 10
        PlotArea.Left = 10
        ' Leave a 10-pixel margin on each side and 60 pixels below for the buttons, which sit at
        ' PlotArea.Bottom + 10.
        PlotArea.Width = Me.ClientRectangle.Width - 20
        PlotArea.Height = Me.ClientRectangle.Height - 60

        cmdStart.Top = PlotArea.Bottom + 10
        cmdStop.Top = PlotArea.Bottom + 10
        cmdExit.Top = PlotArea.Bottom + 10


        SyncLock gPlotLock
            ' Restart the traces at the left edge with the new scales.
            gdCurrentXPix = 0
            gdXPixIncrement = (PlotArea.ClientRectangle.Width + 1) / gdWindowWidth _
                / gdADCFrequency

            ' Resize scales by giDigitalMax: 65536 from Load until cmdStart_Click sets the range's value.
            gdYPixelFactor = (PlotArea.ClientRectangle.Height + 1 - 20) / giDigitalMax

            giLastXPixel = -1
            giLastYPixel(0) = -1
            giLastYPixel(1) = -1
            giLastYPixel(2) = -1
            giLastYPixel(3) = -1

            ' Drawing is re-enabled here, but PlotData is reached only from the timer, which exists
            ' only between Start and Stop.
            gbDrawPlot = True
        End SyncLock

    End Sub

End Class
