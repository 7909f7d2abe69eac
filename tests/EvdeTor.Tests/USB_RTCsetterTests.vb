''' <summary>
''' The jobs of USB_RTCsetter, each with the unit stand-in plugged in and the device opened as the
''' main window does. One class, so one collection: the module holds shared state.
''' </summary>
Public Class USB_RTCsetterTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a freshly plugged unit and a
    ''' device opened by the constructor, and Dispose closes the device before unplugging.
    ''' </summary>
    Private ReadOnly unit As New RtcUnit

    Public Sub New()
        unit.Plug()
        USB_Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        USB_Close()
        unit.Unplug()
    End Sub

    <Fact>
    Public Sub OpenFindsThePluggedUnit()
        Assert.True(OpenFlag)
        Assert.Equal(0S, erf)
    End Sub

    <Fact>
    Public Sub CloseClosesTheDevice()
        USB_Close()
        Assert.False(OpenFlag)
    End Sub

    <Fact>
    Public Sub CheckPeripheralSeesTheUnitUntilUnplugged()
        ' CheckPeripheral reports whether the unit is present without opening it: after the close
        ' it is True while OpenFlag stays False, and once the unit is unplugged it is False.
        USB_Close()
        Assert.True(CheckPeripheral())
        Assert.False(OpenFlag)
        unit.Unplug()
        Assert.False(CheckPeripheral())
    End Sub

    <Fact>
    Public Sub CheckOsAcceptsThisSystem()
        Assert.True(Check_OS_XpOrLater())
    End Sub

    <Fact>
    Public Sub SwitchStatusIsSetAndRead()
        Assert.Equal("00" & vbCr, Get_SW(&H1A, 3))
        ' The unit keeps only the low byte, so data 1FF, or 511, is stored and echoed as FF.
        Assert.Equal("FF" & vbCr, Set_SW(&H1A, 3, "1FF"))
        Assert.Equal("FF" & vbCr, Get_SW(&H1A, 3))
        Assert.Equal(0S, flg)
        Assert.Equal("7F" & vbCr, Set_SW(5, 3, "7F"))
        Assert.Equal("7F" & vbCr, Get_SW(5, 3))
    End Sub

    <Fact>
    Public Sub ShiftDipIsSetAndReadApartFromSwitches()
        Assert.Equal("5A" & vbCr, Set_SFT(&H1A, 3, "5A"))
        Assert.Equal("5A" & vbCr, Get_SFT(&H1A, 3))
        Assert.Equal("5A" & vbCr, Set_SFT(5, 3, "5A"))
        ' Shift DIP values are kept apart from switch status: after setting shift 5A at 1A/3, the
        ' switch there still reads 00.
        Assert.Equal("00" & vbCr, Get_SW(&H1A, 3))
    End Sub

    <Fact>
    Public Sub TriggerModeIsSetPaddedAndRead()
        Dim dt As String = "3FF"
        Assert.Equal("T1" & vbCr, Set_STM(dt))
        ' Set_STM changes the caller's string, padding "3FF" to four characters as "03FF".
        Assert.Equal("03FF", dt)
        Assert.Equal("T1" & vbCr, Get_STM())
        Assert.Equal("T0" & vbCr, Set_STM("0"))
    End Sub

    <Fact>
    Public Sub SwitchesAreRegistered()
        Assert.Equal("SE" & vbCr, Regist_SW())
    End Sub

    <Fact>
    Public Sub TimeIsSetAndRead()
        Assert.Equal("123456" & vbCr, Set_Time("123456"))
        Assert.Equal("123456" & vbCr, Get_Time())
    End Sub

    <Fact>
    Public Sub DayIsSetAndRead()
        Assert.Equal("261215" & vbCr, Set_Day("261215"))
        Assert.Equal("261215" & vbCr, Get_Day())
    End Sub

    <Fact>
    Public Sub DayAndTimeAreReadTogether()
        Set_Day("261215")
        Set_Time("235959")
        Assert.Equal("261215235959" & vbCr, Get_DayTime())
    End Sub

    <Fact>
    Public Sub RawWriteAndReadExchangeAReply()
        USB_Write("M101010")
        Assert.Equal("101010" & vbCr, USB_Read())
        ' The unit sent one reply for the one command, so a second read finds nothing and returns
        ' an empty string.
        Assert.Equal("", USB_Read())
    End Sub

    <Fact>
    Public Sub FailedTransferAfterTheUnitHasGoneClosesTheDevice()
        unit.Unplug()
        ' After the unit has gone, a read fails quietly and the device still counts as open; only
        ' CheckInvalidHandle closes it.
        Assert.Equal("", USB_Read())
        Assert.True(OpenFlag)
        CheckInvalidHandle()
        Assert.False(OpenFlag)
    End Sub

    <Fact>
    Public Sub CommandWhileClosedIsNotSent()
        Set_Time("123456")
        USB_Read()
        USB_Close()
        ' While closed, the command is not sent: Set_Time returns an empty string with flg at -1,
        ' and after reopening the time is still the earlier 123456.
        Assert.Equal("", Set_Time("111111"))
        Assert.Equal(-1S, flg)
        USB_Open()
        Assert.Equal("123456" & vbCr, Get_Time())
    End Sub

    <Fact>
    Public Sub UnansweredCommandIsResentOnceAfterReopening()
        Dim started As Integer = Environment.TickCount
        ' The unit ignores "Q", so no reply comes; the call returns 1 only after at least 3400 ms,
        ' and afterwards the device is still open and answers a normal command.
        Assert.Equal(1S, UsbSndGetRep("Q", 0))
        Assert.True(Environment.TickCount - started >= 3400)
        Assert.True(OpenFlag)
        Assert.Equal("123456" & vbCr, Set_Time("123456"))
    End Sub

End Class
