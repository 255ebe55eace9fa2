Imports System.IO
Imports USB_IO_Family
Imports Xunit

<Collection("board")>
Public Class IoCtlTests
    Implements IDisposable

    ' Opens boards 0, 1 and 2: products &H110, &H111 and &H120. Each open starts the signal
    ' again at its first line.
    Private ReadOnly io As New ioCtl

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so every test starts
    ''' with the three boards freshly opened.
    ''' </summary>
    Public Sub New()
        io.openDevice()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        io.closeDevice()
    End Sub

    ' One raw exchange with board 0: the command, then its data from sendData(1) on.
    Private Function Exchange(ByVal command As Byte, ByVal ParamArray data() As Byte) As Byte()
        ' Index 0 holds the command and the data starts at index 1. CopyTo throws if more than 64
        ' data bytes are given.
        Dim sndData(64) As Byte
        Dim rcvData(64) As Byte
        sndData(0) = command
        data.CopyTo(sndData, 1)
        Assert.Equal(ioCtl.ERR_NONE, io.sendRcv(sndData, rcvData))
        Return rcvData
    End Function

    ' The trace ends with the last request's report, then its answer's.
    Private Shared Function LastRequest() As String
        Dim lines() As String = File.ReadAllLines(BoardSettings.TracePath)
        Return lines(lines.Length - 2)
    End Function

    Private Function Inputs(ByVal port As Byte, ByVal data As Byte, Optional ByVal deviceNo As Integer = 0) As Byte()
        Dim stOutput(1) As ioCtl.ST_CTL_OUTPUT
        Dim stInput As ioCtl.ST_CTL_INPUT
        stOutput(0).Port = port
        stOutput(0).Data = data
        Assert.Equal(ioCtl.ERR_NONE, io.ctlOutIn(stOutput, stInput, deviceNo))
        Return stInput.Data
    End Function

    <Fact>
    Public Sub EveryCallOutsideTheOpenBoardsIsNotOpen()
        ' This ioCtl is never opened. The last two calls use the open io with device numbers 3 and
        ' -1, which shows that only 0 to 2 are accepted.
        Dim closed As New ioCtl
        Dim sndData(64) As Byte
        Dim rcvData(64) As Byte
        Dim serial As Byte
        Dim prt As ioCtl.ST_CTL_PROPERTY
        Dim stOutput(1) As ioCtl.ST_CTL_OUTPUT
        Dim stInput As ioCtl.ST_CTL_INPUT
        Dim cntOut(1) As ioCtl.ST_CTL_CONTINUE_OUTPUT
        Dim stAD(1) As ioCtl.ST_CTL_AD
        Dim cntr() As ioCtl.ST_CTL_COUNTER = Nothing
        Dim osc As ioCtl.ST_CTL_OSC_INPUT
        Dim results() As Integer = {closed.sendRcv(sndData, rcvData), closed.wrtDeviceSerial(1), closed.getDeviceSerial(serial),
            closed.getProperty(prt), closed.wrtProperty(prt), closed.ctlOutIn(stOutput, stInput), closed.ctlInOut(stInput, stOutput),
            closed.ctlCntOut(cntOut), closed.ctlADIn(stAD), closed.ctlPwmPreriod(New ioCtl.ST_CTL_PWM_PERIOD),
            closed.ctlPwmDuty(New ioCtl.ST_CTL_PWM_DUTY), closed.ctlPwmOn(1), closed.ctlCounter(cntr),
            closed.ctlOscFmtSet(New ioCtl.ST_CTL_OSC_FMT), closed.ctlOscInput(osc), io.sendRcv(sndData, rcvData, 3), io.ctlADIn(stAD, -1)}
        Assert.All(results, Sub(rtn) Assert.Equal(ioCtl.ERR_NOT_OPEN, rtn))
    End Sub

    <Fact>
    Public Sub OpenSkipsForeignDevicesAndCloseLetsItOpenAgain()
        ' The foreign 046d device in the list is skipped, and the products keep their list order.
        ' A second open while boards are open returns ERR_OPEN. After closing, the count is 0 and
        ' calls fail until the next open finds the three boards again.
        Assert.Equal(3, io.gDeviceCnt)
        Assert.Equal(New UInt16() {&H110, &H111, &H120}, io.gProductID.Take(3))
        Assert.Equal(ioCtl.ERR_OPEN, io.openDevice())
        io.closeDevice()
        Assert.Equal(0, io.gDeviceCnt)
        Assert.Equal(ioCtl.ERR_NOT_OPEN, io.ctlPwmOn(0))
        Assert.Equal(3, io.openDevice())
    End Sub

    <Fact>
    Public Sub SendRcvReturnsTheBoardsReply()
        ' The reply echoes the command in byte 0.
        Dim reply() As Byte = Exchange(&H99)
        Assert.Equal(&H99, reply(0))
        Assert.Equal(Asc("t"), reply(1))
    End Sub

    <Fact>
    Public Sub WrtDeviceSerialChangesOnlyTheSerial()
        ' The block holds the values 101 to 162. It is written with F1 and read back with F0 after
        ' the serial change. Only its first 61 bytes are compared with reply bytes 1 to 61.
        Dim block() As Byte = Enumerable.Range(101, 62).Select(Function(v) CByte(v)).ToArray()
        Exchange(&HF1, block)
        Assert.Equal(ioCtl.ERR_NONE, io.wrtDeviceSerial(&H5A))
        Dim serial As Byte
        Assert.Equal(ioCtl.ERR_NONE, io.getDeviceSerial(serial))
        Assert.Equal(&H5A, serial)
        Assert.Equal(block.Take(61), Exchange(&HF0).Skip(1).Take(61))
    End Sub

    <Fact>
    Public Sub WrtPropertyWritesEachFieldAtItsOffsetAndKeepsTheRest()
        ' Each field holds its own offset in the block; every other byte k holds 100 + k.
        Exchange(&HF9, Enumerable.Range(101, 62).Select(Function(v) CByte(v)).ToArray())
        ' Each field is given the number of its own offset. Offsets 3, 4 and 13 are set by no
        ' field, so they must keep 103, 104 and 113.
        Dim prt As New ioCtl.ST_CTL_PROPERTY With {.ADCount = 1, .PullUpStop = 2, .InputPort1 = 5, .InputPort2 = 6,
            .InputPort3 = 7, .InputPort4 = 8, .OutDefPort1 = 9, .OutDefPort2 = 10, .OutDefPort3 = 11, .OutDefPort4 = 12,
            .PwmEnable = 14, .Cntr1 = 15, .Cntr2 = 16}
        Assert.Equal(ioCtl.ERR_NONE, io.wrtProperty(prt))
        Dim read As ioCtl.ST_CTL_PROPERTY
        Assert.Equal(ioCtl.ERR_NONE, io.getProperty(read))
        Assert.Equal(prt, read)
        Dim block() As Byte = Exchange(&HF8)
        For k As Integer = 1 To 62
            ' For example, k = 14 expects 14 (PwmEnable), k = 13 expects 113 and k = 20 expects
            ' 120.
            Assert.Equal(If(k <= 16 And k <> 3 And k <> 4 And k <> 13, k, 100 + k), CInt(block(k)))
        Next
    End Sub

    <Fact>
    Public Sub OutInReadsAfterItsOutputsAndInOutBefore()
        ' ctlOutIn writes 0x3C to port 3 and then reads it back in Data(2). ctlInOut reads first,
        ' so it still sees 0x3C. The later read shows the 0xC3 it wrote. A port-0 entry is used
        ' here only to get a read.
        Assert.Equal(&H3C, Inputs(3, &H3C)(2))
        Dim stOutput(1) As ioCtl.ST_CTL_OUTPUT
        Dim stInput As ioCtl.ST_CTL_INPUT
        stOutput(0).Port = 3
        stOutput(0).Data = &HC3
        Assert.Equal(ioCtl.ERR_NONE, io.ctlInOut(stInput, stOutput))
        Assert.Equal(&H3C, stInput.Data(2))
        Assert.Equal(&HC3, Inputs(0, 0)(2))
    End Sub

    <Fact>
    Public Sub InputByteCountDependsOnTheProduct()
        ' &H110 gives 3 bytes, &H111 gives 4 and &H120 gives 2; Data has one slot more.
        Assert.Equal({3, 4, 2}, {0, 1, 2}.Select(Function(deviceNo) UBound(Inputs(0, 0, deviceNo))))
    End Sub

    <Fact>
    Public Sub CntOutAppliesTheStepsInOrderWithTheirWaits()
        ' Only two entries are sent. The 60 ms wait on the first step makes the whole call last at
        ' least that long. Port 2 ends at the last value, 0x22, read in Data(1).
        Dim cntOut(2) As ioCtl.ST_CTL_CONTINUE_OUTPUT
        cntOut(0) = New ioCtl.ST_CTL_CONTINUE_OUTPUT With {.Port = 2, .Data = &H11, .WaitL = 60}
        cntOut(1) = New ioCtl.ST_CTL_CONTINUE_OUTPUT With {.Port = 2, .Data = &H22}
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.Equal(ioCtl.ERR_NONE, io.ctlCntOut(cntOut))
        Assert.True(watch.ElapsedMilliseconds >= 60)
        Assert.Equal(&H22, Inputs(0, 0)(1))
    End Sub

    <Fact>
    Public Sub ADInReadsTheChannelsAskedFor()
        ' The channels are asked for in reverse order, and each result lands in its own entry.
        ' Each ctlADIn takes the next signal line: first 1000 and 300, then 512 and 700.
        Dim stAD(2) As ioCtl.ST_CTL_AD
        stAD(0).Chanel = 2
        stAD(1).Chanel = 1
        Assert.Equal(ioCtl.ERR_NONE, io.ctlADIn(stAD))
        Assert.Equal({300, 1000}, {CInt(stAD(0).AD), CInt(stAD(1).AD)})
        Assert.Equal(ioCtl.ERR_NONE, io.ctlADIn(stAD))
        Assert.Equal({700, 512}, {CInt(stAD(0).AD), CInt(stAD(1).AD)})
    End Sub

    <Fact>
    Public Sub PwmPeriodReachesTheBoard()
        Assert.Equal(ioCtl.ERR_NONE, io.ctlPwmPreriod(New ioCtl.ST_CTL_PWM_PERIOD With {.Period = New UInt16() {1000, 20000, 0}}))
        ' The trace starts with 00 and the command 40, then each period as two bytes, low byte
        ' first: 1000 = 0x03E8 gives e8 03, 20000 = 0x4E20 gives 20 4e.
        Assert.StartsWith("00 40 e8 03 20 4e 00", LastRequest())
    End Sub

    <Fact>
    Public Sub PwmDutyReachesTheBoard()
        Assert.Equal(ioCtl.ERR_NONE, io.ctlPwmDuty(New ioCtl.ST_CTL_PWM_DUTY With {.Duty = New UInt16() {250, 500, 0}}))
        ' 250 = 0x00FA gives fa 00, and 500 = 0x01F4 gives f4 01.
        Assert.StartsWith("00 41 fa 00 f4 01 00", LastRequest())
    End Sub

    <Fact>
    Public Sub PwmOnReachesTheBoard()
        Assert.Equal(ioCtl.ERR_NONE, io.ctlPwmOn(ioCtl.PWM_ENABLE))
        Assert.StartsWith("00 42 01 00", LastRequest())
    End Sub

    <Fact>
    Public Sub CounterCountsTheEdgesOfTheWatchedPins()
        ' Counter 1 counts L->H on port 1 pin 0, counter 2 H->L on pin 1.
        io.wrtProperty(New ioCtl.ST_CTL_PROPERTY With {.Cntr1 = ioCtl.IO_CNTR_ON Or ioCtl.IO_CNTR_LO_HI, .Cntr2 = ioCtl.IO_CNTR_ON Or ioCtl.IO_CNTR_HI_LO})
        ' Driving port 1 to 0 first makes both pins start low. High, low, high then gives pin 0
        ' two rises and pin 1 one fall. InCounter grows by 3 for both, one for each of the three
        ' exchanges.
        Inputs(1, 0)
        Dim before() As ioCtl.ST_CTL_COUNTER = Nothing
        Dim after() As ioCtl.ST_CTL_COUNTER = Nothing
        Assert.Equal(ioCtl.ERR_NONE, io.ctlCounter(before))
        For Each level As Byte In {ioCtl.IO_PIN0 Or ioCtl.IO_PIN1, 0, ioCtl.IO_PIN0 Or ioCtl.IO_PIN1}
            Inputs(1, level)
        Next
        Assert.Equal(ioCtl.ERR_NONE, io.ctlCounter(after))
        Assert.Equal({2UI, 3UI, 1UI, 3UI}, {after(0).Count - before(0).Count, after(0).InCounter - before(0).InCounter,
            after(1).Count - before(1).Count, after(1).InCounter - before(1).InCounter})
    End Sub

    <Fact>
    Public Sub OscFmtSetSendsPeriodAndSlotsAndReturnsBytesPerSample()
        Dim fmt As New ioCtl.ST_CTL_OSC_FMT With {.Period = 375, .OscFmt = New Byte() {&H81, &H42, &H22, 0}}
        Assert.Equal(4, io.ctlOscFmtSet(fmt))
        ' 375 = 0x0177 is sent as 77 01, followed by the four slot bytes unchanged.
        Assert.StartsWith("00 44 77 01 81 42 22 00", LastRequest())
        ' The call leaves the caller's format array at its length.
        Assert.Equal(4, fmt.OscFmt.Length)
    End Sub

    <Fact>
    Public Sub OscFmtSetCountsAD10AheadOfTheOtherFlags()
        Assert.Equal(3, io.ctlOscFmtSet(New ioCtl.ST_CTL_OSC_FMT With {.OscFmt = New Byte() {&HE1, &H61}}))
    End Sub

    <Fact>
    Public Sub OscInputReturnsTheSamplesOfTheFormat()
        Inputs(2, &H5A)
        ' With this format, each sample is channel 1 as two bytes, low byte first, followed by
        ' port 2. Examples are e8 03 (1000) and 00 02 (512), each followed by 5a. The 60 bytes
        ' hold 20 such 3-byte samples.
        io.ctlOscFmtSet(New ioCtl.ST_CTL_OSC_FMT With {.Period = 375, .OscFmt = New Byte() {&H81, &H22}})
        Dim osc As ioCtl.ST_CTL_OSC_INPUT
        Assert.Equal(ioCtl.ERR_NONE, io.ctlOscInput(osc))
        Assert.Equal(60, osc.OscDataLenB)
        Assert.Equal(New Byte() {&HE8, 3, &H5A, 0, 2, &H5A, 3, 0, &H5A}, osc.OscData.Take(9))
    End Sub

End Class
