Imports ErrorCode = VBLibraries.Command.HIDCommand.ErrorCode

Public Class RegisterTests
    Inherits Bench

    Private Device As SimulatedDevice
    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs per test; Device is only assigned
    ''' through Open's second argument.
    ''' </summary>
    Private ReadOnly Syrilia As SYRILIA_2_USB3 = Open(, Device)

    <Fact>
    Public Sub WrittenValuesReadBack()
        Dim Value As Byte
        ' FX3 registers take an address, I2C registers a device address and a register, and FPGA
        ' registers two numbers; each is written and then read back.
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.SetFX3Register(5, &H12))
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetFX3Register(5, Value))
        Assert.Equal(&H12, Value)

        Assert.Equal(ErrorCode.HID_ACK, Syrilia.SetFX3I2CRegister(&H68, 9, &H34))
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetFX3I2CRegister(&H68, 9, Value))
        Assert.Equal(&H34, Value)

        Assert.Equal(ErrorCode.HID_ACK, Syrilia.SetFPGARegister(3, 1, &H56))
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetFPGARegister(3, 1, Value))
        Assert.Equal(&H56, Value)
    End Sub

    <Fact>
    Public Sub AnAddressTheDeviceLacksGivesItsErrorCode()
        ' Value starts at 7 so the final check shows that failed reads leave it untouched.
        Dim Value As Byte = 7
        Assert.Equal(ErrorCode.HID_BAD_ADDR, Syrilia.GetFX3Register(&H20, Value))
        Assert.Equal(ErrorCode.HID_BAD_ADDR, Syrilia.SetFX3Register(&H20, 1))
        ' Register 2 refuses writes, and the check on Device below shows it still holds 2.
        Assert.Equal(ErrorCode.HID_REG_ACCES_NOT_SUPPORTED, Syrilia.SetFX3Register(2, 0))
        Assert.Equal(ErrorCode.HID_I2C_NO_ANSWER, Syrilia.GetFX3I2CRegister(&H10, 0, Value))
        Assert.Equal(ErrorCode.HID_BAD_ADDR, Syrilia.GetFPGARegister(0, 1, Value))
        Assert.Equal(ErrorCode.HID_BAD_ADDR, Syrilia.SetFPGARegister(3, &H40, 1))
        Assert.Equal(7, Value)
        Assert.Equal(2, Device.FX3Registers(2))
    End Sub

    <Fact>
    Public Sub VersionsAndStateComeFromTheRegisters()
        Device.FX3Registers(0) = 1
        Device.FX3Registers(1) = 4
        Device.FX3Registers(3) = &H23
        Device.FX3Registers(&HC) = 9
        Device.FPGARegisters(3) = &HAB
        Device.FPGARegisters(4) = &H3

        Dim Version As SYRILIA_2_USB3.version
        ' The controller version is FX3 registers 0 and 1; the video processor version is the two
        ' nibbles of register 3, so &H23 gives 2.3.
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetUSB3ControllerVersion(Version))
        Assert.Equal({1, 4}, {Version.Major, Version.Minor})
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetVideoProcessorVersion(Version))
        Assert.Equal({2, 3}, {Version.Major, Version.Minor})
        Dim Edid As Byte
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetEDIDVersion(Edid))
        Assert.Equal(9, Edid)
        Dim OK As Boolean
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.IsVideoProcessorOK(OK))
        Assert.True(OK)
        Assert.True(Syrilia.IsVideoProcessorLoaded())

        ' FPGA registers 3 and 4 change together, so these checks don't show which one decides the
        ' result; register 3 at &HFF reads as version 0.0, not 15.15.
        Device.FX3Registers(3) = &HFF
        Device.FPGARegisters(3) = &HAA
        Device.FPGARegisters(4) = &H2
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetVideoProcessorVersion(Version))
        Assert.Equal({0, 0}, {Version.Major, Version.Minor})
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.IsVideoProcessorOK(OK))
        Assert.False(OK)
        Assert.False(Syrilia.IsVideoProcessorLoaded())
    End Sub

    <Fact>
    Public Sub ReadsTheVideoInput()
        ' The HDMI receiver locked at 1920x1080, and a line every 14.81 us: 1080p60.
        Dim Receiver As Byte() = Device.I2CRegisters(&H68)
        ' The width is the low nibble of register 7 and all of register 8, &H780 = 1920; registers
        ' 9 and 10 give &H438 = 1080.
        Receiver(7) = &HA7
        Receiver(8) = &H80
        Receiver(9) = &H4
        Receiver(10) = &H38
        ' Register 2 is the high byte and register 1 the low byte of the line time in hundredths
        ' of a microsecond: &H05C9 = 1481.
        Device.FPGARegisters(1) = &HC9
        Device.FPGARegisters(2) = &H5
        Dim Input As HIDCommand.VideoFormat
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetVideoInputI2C(Input))
        Assert.Equal({1920, 1080, 1}, {Input.ActivesPixel, Input.ActiveLinesF0, Input.Locked})
        Dim LineRate As UShort
        Assert.True(Syrilia.GetLineRate(LineRate))
        Assert.Equal(1481, LineRate)
        Dim FrameRate As UShort
        Assert.True(Syrilia.GetFrameRateSPI(Input, FrameRate))
        Assert.InRange(FrameRate, 5995, 6005)
        ' The frame rate also depends on the line count in Input; with 1000 active lines
        ' GetFrameRateSPI returns False.
        Input.ActiveLinesF0 = 1000
        Assert.False(Syrilia.GetFrameRateSPI(Input, FrameRate))

        ' Lands in FX3 registers 5 to 11 as big-endian pairs: width &H0500 = 1280, lines &H02D0 =
        ' 720, frame rate &H1770 = 6000 hundredths of a hertz, then the lock byte.
        Dim FX3Input As Byte() = {&H5, &H0, &H2, &HD0, &H17, &H70, &H1}
        Array.Copy(FX3Input, 0, Device.FX3Registers, 5, FX3Input.Length)
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetVideoInputFX3(Input))
        Assert.Equal({1280, 720, 1}, {Input.ActivesPixel, Input.ActiveLinesF0, Input.Locked})
        Assert.True(Syrilia.GetFrameRateFX3(FrameRate))
        Assert.Equal(6000, FrameRate)

        ' Clearing the upper nibble of register 7 drops the lock, and the whole format then reads
        ' as zeros although the size registers are unchanged.
        Receiver(7) = &H7
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.GetVideoInputI2C(Input))
        Assert.Equal({0, 0, 0}, {Input.ActivesPixel, Input.ActiveLinesF0, Input.Locked})
    End Sub

    <Fact>
    Public Sub StopFPGADownloadSetsBitZeroOfRegisterFour()
        Device.FX3Registers(4) = &H80
        ' Only bit 0 is set; the &H80 already in register 4 stays.
        Assert.Equal(ErrorCode.HID_ACK, Syrilia.StopFPGADownload())
        Assert.Equal(&H81, Device.FX3Registers(4))
    End Sub

End Class
