Imports CyUSB

Public Class DeviceListTests
    Inherits Bench

    <Fact>
    Public Sub NamesEachModelFromItsID()
        ' With only the keyboard plugged in, the name falls back to "Custom firmware" and no known
        ' device counts as present.
        Assert.Equal("Custom firmware", SYRILIA_2_USB3.ReturnDeviceName())
        Assert.False(SYRILIA_2_USB3.IsSyriliaPresent())

        ' Each tuple is a vendor, a product and the expected name. Every device is plugged in
        ' alone and detached before the next one, so the name always comes from that single
        ' device.
        Dim Models = {(&H4B4, &HFA, "Cypress"), (&H2997, &H1, "DVIUSB"), (&H2997, &H2, "DVIUSB"), (&H2997, &H4, "4K2USB3"),
            (&H2997, &H5, "4K2USB3"), (&H2997, &H9, "VGA2USB3"), (&H2997, &HA, "VGA2USB3"), (&H2997, &HB, "SDI2USB3"),
            (&H2997, &H8, "MIRORIA DONGLE"), (&H2997, &HC, "MIRORIA HUB"), (&H2997, &HD, "SHARE - DUAL VIDEO"),
            (&H2997, &H14, "SHARE1 - REV2"), (&H2997, &HE, "SHARE - SINGLE VIDEO"), (&H2997, &HF, "SHARE2 - REV2"),
            (&H2997, &H10, "HD2USB3"), (&H95D, &H9203, "DRATAVIA RIGEL")}
        For Each Model In Models
            Dim Device As SimulatedDevice = Plug(Model.Item1, Model.Item2)
            Assert.Equal(Model.Item3, SYRILIA_2_USB3.ReturnDeviceName())
            ' Every pair counts as present except those with vendor &H4B4.
            Assert.Equal(Model.Item1 <> &H4B4, SYRILIA_2_USB3.IsSyriliaPresent())
            SimulatedBus.Detach(Device)
        Next
    End Sub

    <Fact>
    Public Sub FindsADeviceWaitingInTheBootloader()
        Assert.False(SYRILIA_2_USB3.IsSyriliaPresentInNonWorkingBootloaderDevice())
        ' These are the products that SimulatedDevice.IsBootloader accepts with vendor &H4B4. Such
        ' a device has no HID path, so it can only be found through CyUSB.
        For Each Product As Integer In {&HF0, &HF1, &HF3, &H4720}
            Dim Device As SimulatedDevice = Plug(&H4B4, Product)
            Assert.True(SYRILIA_2_USB3.IsSyriliaPresentInNonWorkingBootloaderDevice())
            SimulatedBus.Detach(Device)
        Next
    End Sub

    <Fact>
    Public Sub DownloadsFirmwareIntoTheRAMOfABootloader()
        Dim Syrilia As SYRILIA_2_USB3 = NewSyrilia()
        Dim Reports As New List(Of String)
        AddHandler Syrilia.OnSYRILIAActionReport, Sub(Sender, Report) Reports.Add(Report)
        Plug(&H4B4, &HF3)
        Assert.Equal(1, Syrilia.GetDeviceInBootmodeList.Count)
        Dim Boot As CyUSBDevice = Syrilia.GetDeviceInBootmodeList(0)

        ' The two files differ only in their second byte. The first is refused with the FAILED
        ' report, the second loads, and a second load into the same running device is refused
        ' until a reset.
        Assert.False(Syrilia.DowloadFx3FirmwareToRAM(Boot, FileOf({&H43, &H58, 1, 2})))
        Assert.Equal("Firmware Download Error = FAILED", Reports.Last())
        Assert.True(Syrilia.DowloadFx3FirmwareToRAM(Boot, FileOf({&H43, &H59, 1, 2})))
        Assert.False(Syrilia.DowloadFx3FirmwareToRAM(Boot, FileOf({&H43, &H59, 1, 2})))
        Assert.Equal("Please reset your device to download firmware", Reports.Last())
    End Sub

    <Fact>
    Public Sub ProgramsThePickedImageIntoTheFlashOfABootloader()
        Dim Syrilia As SYRILIA_2_USB3 = NewSyrilia()
        Dim Reports As New List(Of String)
        AddHandler Syrilia.OnSYRILIAActionReport, Sub(Sender, Report) Reports.Add(Report)
        Dim Device As SimulatedDevice = Plug(&H4B4, &H4720)
        Dim Boot As CyFX3Device = CType(Syrilia.GetDeviceInBootmodeList(0), CyFX3Device)
        Dim Image As Byte() = New Byte() {&H43, &H59}.Concat(RandomBytes(500)).ToArray()
        ' FileToOpen makes the Bench timer type this name into the open dialog and press Open. The
        ' bytes are written again because ChangeExtension only changes the path string.
        FileToOpen = IO.Path.ChangeExtension(FileOf(Image), ".img")
        IO.File.WriteAllBytes(FileToOpen, Image)

        Syrilia.DownloadUserImgInSPIEEPROM(Boot)
        Assert.Equal("Programming of SPI FLASH Success!", Messages.Single())
        ' The image must land at flash address 0.
        Assert.Equal(Image, Device.Flash.Take(Image.Length))

        FileToOpen = Nothing
        ' With FileToOpen at Nothing, the timer presses Cancel. The test expects a cancel report
        ' and no second message box.
        Syrilia.DownloadUserImgInSPIEEPROM(Boot)
        Assert.Equal("User Cancelled operation", Reports.Last())
        Assert.Single(Messages)
    End Sub

End Class
