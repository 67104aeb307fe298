' Stand-in for the data-acquisition board's driver, for machines that have no board.
' It simulates the boards in software: meOpen reads ME_DEVICES (number of boards, default 1)
' and ME_AI_STREAMING (0: the boards have no AI streaming subdevice). Each board is of type
' &H1B0001 and its subdevice 0 streams analog input, each channel carrying its own sine wave.
Module meDriver
    Public Const METAFUNCTION_FLAGS_NONE As Integer = 0
    Public Const ME_ERRNO_SUCCESS As Integer = 0

    Public Structure meIOStreamConfig_t
        Public iChannel As Integer
        Public iStreamConfig As Integer
        Public iRef As Integer
        Public iFlags As Integer
    End Structure

    Public Structure meIOStreamTrigger
        Public iAcqStartTrigType As Integer
        Public iAcqStartTrigChan As Integer
        Public iAcqStartTicksLow As Integer
        Public iAcqStartTicksHigh As Integer
        Public iScanStartTrigType As Integer
        Public iScanStartTicksLow As Integer
        Public iScanStartTicksHigh As Integer
        Public iConvStartTrigType As Integer
        Public iConvStartTicksLow As Integer
        Public iConvStartTicksHigh As Integer
        Public iFlags As Integer

        ' Clears every field.
        Public Sub Initialize()
            iAcqStartTrigType = 0
            iAcqStartTrigChan = 0
            iAcqStartTicksLow = 0
            iAcqStartTicksHigh = 0
            iScanStartTrigType = 0
            iScanStartTicksLow = 0
            iScanStartTicksHigh = 0
            iConvStartTrigType = 0
            iConvStartTicksLow = 0
            iConvStartTicksHigh = 0
            iFlags = 0
        End Sub
    End Structure

    Public Structure meIOStreamStart_t
        Public iDevice As Integer
        Public iSubdevice As Integer
        Public iStartMode As Integer
        Public iTimeOut As Integer
        Public iFlags As Integer
        Public iErrno As Integer
    End Structure

    Public Structure meIOStreamStop_t
        Public iDevice As Integer
        Public iSubdevice As Integer
        Public iStopMode As Integer
        Public iFlags As Integer
        Public iErrno As Integer
    End Structure

    ' The stand-in's own error codes.
    Private Const ERRNO_NOT_OPEN As Integer = 1
    Private Const ERRNO_NO_DEVICE As Integer = 2
    Private Const ERRNO_NO_SUBDEVICE As Integer = 3
    Private Const ERRNO_BAD_VALUE As Integer = 4
    Private Const ERRNO_NOT_CONFIGURED As Integer = 5
    Private Const ERRNO_NOT_RUNNING As Integer = 6

    Private Const DEVICE_TYPE As Integer = &H1B0001
    Private Const AI_TYPE As Integer = &H180002
    Private Const STREAMING_SUBTYPE As Integer = &H190002
    Private Const ERROR_REPORT_ON As Integer = &H20002
    Private Const NUM_CHANNELS As Integer = 8
    Private Const BASE_CLOCK As Double = 10000000
    Private Const DIGITAL_MAX As Integer = 65535
    ' Voltage ranges of the 16-bit converter, by index.
    Private ReadOnly gdRangeMin() As Double = {-10, -2.5, 0, 0}
    Private ReadOnly gdRangeMax() As Double = {10, 2.5, 10, 2.5}

    Private ReadOnly gLock As New Object
    Private gbErrorReport As Boolean
    Private gbOpen As Boolean
    Private giNumDevices As Integer
    Private gbAIStreaming As Boolean
    Private gConfig() As meIOStreamConfig_t
    Private gdScanRate As Double
    Private giStreamDevice As Integer = -1
    Private gbRunning As Boolean
    Private gStreamClock As Stopwatch
    Private glScansRead As Long

    Private Function Failed(ByVal sCall As String, ByVal iErrno As Integer) As Integer
        If gbErrorReport Then Console.Error.WriteLine("{0} failed with error {1}", sCall, iErrno)
        Return iErrno
    End Function

    Private Function CheckDevice(ByVal iDevice As Integer) As Integer
        If Not gbOpen Then Return ERRNO_NOT_OPEN
        If iDevice < 0 Or iDevice >= giNumDevices Then Return ERRNO_NO_DEVICE
        Return ME_ERRNO_SUCCESS
    End Function

    Private Function CheckSubdevice(ByVal iDevice As Integer, ByVal iSubdevice As Integer) As Integer
        Dim iErrno As Integer = CheckDevice(iDevice)
        If iErrno = ME_ERRNO_SUCCESS And (Not gbAIStreaming Or iSubdevice <> 0) Then iErrno = ERRNO_NO_SUBDEVICE
        Return iErrno
    End Function

    Private Sub SplitTicks(ByVal lTicks As Long, ByRef iTicksLow As Integer, ByRef iTicksHigh As Integer)
        Dim lLow As Long = lTicks And &HFFFFFFFFL
        If lLow > Integer.MaxValue Then lLow -= &H100000000L
        iTicksLow = CInt(lLow)
        iTicksHigh = CInt(lTicks >> 32)
    End Sub

    ' &H20002 switches the report of failing calls to standard error on; other values switch it off.
    Public Function meErrorSetDefaultProc(ByVal iSwitch As Integer) As Integer
        gbErrorReport = (iSwitch = ERROR_REPORT_ON)
        Return ME_ERRNO_SUCCESS
    End Function

    Public Function meOpen(ByVal iFlags As Integer) As Integer
        Dim sDevices As String = Environment.GetEnvironmentVariable("ME_DEVICES")
        SyncLock gLock
            giNumDevices = If(String.IsNullOrEmpty(sDevices), 1, CInt(sDevices))
            gbAIStreaming = Environment.GetEnvironmentVariable("ME_AI_STREAMING") <> "0"
            gbOpen = True
        End SyncLock
        Return ME_ERRNO_SUCCESS
    End Function

    ' Ends the session and a running stream with it.
    Public Function meClose(ByVal iFlags As Integer) As Integer
        SyncLock gLock
            If Not gbOpen Then Return Failed("meClose", ERRNO_NOT_OPEN)
            gbOpen = False
            gbRunning = False
            giStreamDevice = -1
        End SyncLock
        Return ME_ERRNO_SUCCESS
    End Function

    Public Function meQueryNumberDevices(ByRef iNumDevices As Integer) As Integer
        If Not gbOpen Then Return Failed("meQueryNumberDevices", ERRNO_NOT_OPEN)
        iNumDevices = giNumDevices
        Return ME_ERRNO_SUCCESS
    End Function

    Public Function meQueryInfoDevice(ByVal iDevice As Integer, ByRef iResolution As Integer, ByRef iNumSubdevices As Integer, _
            ByRef iNumInChannels As Integer, ByRef iNumOutChannels As Integer, ByRef iReserved1 As Integer, _
            ByRef iReserved2 As Integer, ByRef iReserved3 As Integer, ByRef iDevType As Integer) As Integer
        Dim iErrno As Integer = CheckDevice(iDevice)
        If iErrno <> ME_ERRNO_SUCCESS Then Return Failed("meQueryInfoDevice", iErrno)
        iResolution = 16
        iNumSubdevices = If(gbAIStreaming, 1, 0)
        iNumInChannels = If(gbAIStreaming, NUM_CHANNELS, 0)
        iNumOutChannels = 0
        iReserved1 = 0
        iReserved2 = 0
        iReserved3 = 0
        iDevType = DEVICE_TYPE
        Return ME_ERRNO_SUCCESS
    End Function

    ' Finds the first subdevice from iStartSubdevice on of the given type and subtype, and leaves
    ' iSubdevice as it was when there is none.
    Public Function meQuerySubdeviceByType(ByVal iDevice As Integer, ByVal iStartSubdevice As Integer, _
            ByVal iType As Integer, ByVal iSubtype As Integer, ByRef iSubdevice As Integer) As Integer
        Dim iErrno As Integer = CheckDevice(iDevice)
        If iErrno = ME_ERRNO_SUCCESS And Not (gbAIStreaming And iStartSubdevice <= 0 And iType = AI_TYPE _
                And iSubtype = STREAMING_SUBTYPE) Then iErrno = ERRNO_NO_SUBDEVICE
        If iErrno <> ME_ERRNO_SUCCESS Then Return Failed("meQuerySubdeviceByType", iErrno)
        iSubdevice = 0
        Return ME_ERRNO_SUCCESS
    End Function

    Public Function meIOStreamTimeToTicks(ByVal iDevice As Integer, ByVal iSubdevice As Integer, ByVal iTimer As Integer, _
            ByRef dTime As Double, ByRef iTicksLow As Integer, ByRef iTicksHigh As Integer, ByVal iFlags As Integer) As Integer
        Dim iErrno As Integer = CheckSubdevice(iDevice, iSubdevice)
        If iErrno = ME_ERRNO_SUCCESS And dTime < 0 Then iErrno = ERRNO_BAD_VALUE
        If iErrno <> ME_ERRNO_SUCCESS Then Return Failed("meIOStreamTimeToTicks", iErrno)
        SplitTicks(CLng(dTime * BASE_CLOCK), iTicksLow, iTicksHigh)
        Return ME_ERRNO_SUCCESS
    End Function

    Public Function meIOStreamFrequencyToTicks(ByVal iDevice As Integer, ByVal iSubdevice As Integer, ByVal iTimer As Integer, _
            ByRef dFrequency As Double, ByRef iTicksLow As Integer, ByRef iTicksHigh As Integer, ByVal iFlags As Integer) As Integer
        Dim iErrno As Integer = CheckSubdevice(iDevice, iSubdevice)
        If iErrno = ME_ERRNO_SUCCESS And dFrequency <= 0 Then iErrno = ERRNO_BAD_VALUE
        If iErrno <> ME_ERRNO_SUCCESS Then Return Failed("meIOStreamFrequencyToTicks", iErrno)
        SplitTicks(CLng(BASE_CLOCK / dFrequency), iTicksLow, iTicksHigh)
        Return ME_ERRNO_SUCCESS
    End Function

    ' Picks the smallest range that covers dMin to dMax and writes back its bounds, its largest raw
    ' value and its index.
    Public Function meQueryRangeByMinMax(ByVal iDevice As Integer, ByVal iSubdevice As Integer, ByVal iUnit As Integer, _
            ByRef dMin As Double, ByRef dMax As Double, ByRef iMaxData As Integer, ByRef iRange As Integer) As Integer
        Dim iBest As Integer = -1
        Dim iErrno As Integer = CheckSubdevice(iDevice, iSubdevice)
        For i As Integer = 0 To gdRangeMin.Length - 1
            If gdRangeMin(i) <= dMin And gdRangeMax(i) >= dMax Then
                If iBest = -1 OrElse gdRangeMax(i) - gdRangeMin(i) < gdRangeMax(iBest) - gdRangeMin(iBest) Then iBest = i
            End If
        Next
        If iErrno = ME_ERRNO_SUCCESS And iBest = -1 Then iErrno = ERRNO_BAD_VALUE
        If iErrno <> ME_ERRNO_SUCCESS Then Return Failed("meQueryRangeByMinMax", iErrno)
        dMin = gdRangeMin(iBest)
        dMax = gdRangeMax(iBest)
        iMaxData = DIGITAL_MAX
        iRange = iBest
        Return ME_ERRNO_SUCCESS
    End Function

    ' Takes iCount entries from configList on and the scan rate from the trigger's scan ticks.
    Public Function meIOStreamConfig(ByVal iDevice As Integer, ByVal iSubdevice As Integer, ByRef configList As meIOStreamConfig_t, _
            ByVal iCount As Integer, ByRef trigger As meIOStreamTrigger, ByVal iThreshold As Integer, ByVal iFlags As Integer) As Integer
        Dim config(iCount - 1) As meIOStreamConfig_t
        Dim lScanTicks As Long = (CLng(trigger.iScanStartTicksHigh) << 32) Or (trigger.iScanStartTicksLow And &HFFFFFFFFL)
        Dim iErrno As Integer = CheckSubdevice(iDevice, iSubdevice)
        If iErrno = ME_ERRNO_SUCCESS And (iCount < 1 Or lScanTicks <= 0) Then iErrno = ERRNO_BAD_VALUE
        For i As Integer = 0 To iCount - 1
            config(i) = System.Runtime.CompilerServices.Unsafe.Add(configList, i)
            If iErrno = ME_ERRNO_SUCCESS And (config(i).iChannel < 0 Or config(i).iChannel >= NUM_CHANNELS _
                Or config(i).iStreamConfig < 0 Or config(i).iStreamConfig >= gdRangeMin.Length) Then iErrno = ERRNO_BAD_VALUE
        Next
        If iErrno <> ME_ERRNO_SUCCESS Then Return Failed("meIOStreamConfig", iErrno)
        SyncLock gLock
            gConfig = config
            gdScanRate = BASE_CLOCK / lScanTicks
            giStreamDevice = iDevice
            gbRunning = False
        End SyncLock
        Return ME_ERRNO_SUCCESS
    End Function

    ''' <summary>
    ''' Each entry's iStartMode and iTimeOut are ignored, so the stream counts as started at once;
    ''' the board's own driver can instead wait, up to the timeout, for the start in its blocking
    ''' start mode.
    ''' </summary>
    Public Function meIOStreamStart(ByRef startList As meIOStreamStart_t, ByVal iCount As Integer, ByVal iFlags As Integer) As Integer
        Dim iResult As Integer = ME_ERRNO_SUCCESS
        SyncLock gLock
            For i As Integer = 0 To iCount - 1
                Dim entry As meIOStreamStart_t = System.Runtime.CompilerServices.Unsafe.Add(startList, i)
                entry.iErrno = CheckSubdevice(entry.iDevice, entry.iSubdevice)
                If entry.iErrno = ME_ERRNO_SUCCESS And entry.iDevice <> giStreamDevice Then entry.iErrno = ERRNO_NOT_CONFIGURED
                If entry.iErrno = ME_ERRNO_SUCCESS Then
                    gbRunning = True
                    gStreamClock = Stopwatch.StartNew()
                    glScansRead = 0
                Else
                    iResult = Failed("meIOStreamStart", entry.iErrno)
                End If
                System.Runtime.CompilerServices.Unsafe.Add(startList, i) = entry
            Next
        End SyncLock
        Return iResult
    End Function

    Public Function meIOStreamStop(ByRef stopList As meIOStreamStop_t, ByVal iCount As Integer, ByVal iFlags As Integer) As Integer
        Dim iResult As Integer = ME_ERRNO_SUCCESS
        SyncLock gLock
            For i As Integer = 0 To iCount - 1
                Dim entry As meIOStreamStop_t = System.Runtime.CompilerServices.Unsafe.Add(stopList, i)
                entry.iErrno = CheckSubdevice(entry.iDevice, entry.iSubdevice)
                If entry.iErrno = ME_ERRNO_SUCCESS Then
                    If entry.iDevice = giStreamDevice Then gbRunning = False
                Else
                    iResult = Failed("meIOStreamStop", entry.iErrno)
                End If
                System.Runtime.CompilerServices.Unsafe.Add(stopList, i) = entry
            Next
        End SyncLock
        Return iResult
    End Function

    ' Writes the whole scans that are due since the start, at most iCount values, without waiting,
    ' and sets iCount to the number of values written.
    Public Function meIOStreamRead(ByVal iDevice As Integer, ByVal iSubdevice As Integer, ByVal iReadMode As Integer, _
            ByRef iValues As Integer, ByRef iCount As Integer, ByVal iFlags As Integer) As Integer
        SyncLock gLock
            Dim iErrno As Integer = CheckSubdevice(iDevice, iSubdevice)
            If iErrno = ME_ERRNO_SUCCESS And Not (gbRunning And iDevice = giStreamDevice) Then iErrno = ERRNO_NOT_RUNNING
            If iErrno <> ME_ERRNO_SUCCESS Then
                iCount = 0
                Return Failed("meIOStreamRead", iErrno)
            End If
            Dim iEntries As Integer = gConfig.Length
            ' iReadMode is ignored here, so even a read in blocking mode returns at once with only
            ' the scans already due, possibly none; the board's own driver waits in blocking mode
            ' for the requested values.
            Dim lDue As Long = CLng(Math.Floor(gStreamClock.Elapsed.TotalSeconds * gdScanRate)) - glScansRead
            Dim iScans As Integer = CInt(Math.Min(lDue, iCount \ iEntries))
            For iScan As Integer = 0 To iScans - 1
                For iEntry As Integer = 0 To iEntries - 1
                    System.Runtime.CompilerServices.Unsafe.Add(iValues, iScan * iEntries + iEntry) = _
                        RawValue(gConfig(iEntry), (glScansRead + iScan) / gdScanRate)
                Next
            Next
            glScansRead += iScans
            iCount = iScans * iEntries
        End SyncLock
        Return ME_ERRNO_SUCCESS
    End Function

    ' Channel n carries a 6 V sine of (n + 1) / 4 Hz, given in raw values of the entry's range.
    Private Function RawValue(ByVal entry As meIOStreamConfig_t, ByVal dTime As Double) As Integer
        Dim dVolts As Double = 6 * Math.Sin(2 * Math.PI * (entry.iChannel + 1) / 4 * dTime + entry.iChannel)
        Dim dMin As Double = gdRangeMin(entry.iStreamConfig)
        Dim dMax As Double = gdRangeMax(entry.iStreamConfig)
        Return CInt(Math.Max(0, Math.Min(DIGITAL_MAX, (dVolts - dMin) / (dMax - dMin) * DIGITAL_MAX)))
    End Function
End Module
