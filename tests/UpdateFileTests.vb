Imports System.IO
Imports DorbeTix.IniFileWrapper

Public Class UpdateFileTests

    ''' <summary>
    ''' Each call writes the lines to a new temporary file and opens the wrapper on it, so every
    ''' test reads its own file.
    ''' </summary>
    Private Shared Function UpdateFile(ParamArray Lines As String()) As IniFileWrapper
        Dim Name As String = Path.GetTempFileName()
        File.WriteAllLines(Name, Lines)
        Return New IniFileWrapper(Name)
    End Function

    <Fact>
    Public Sub ReadsEveryFieldOfAnUpdateFile()
        ' Version and file fields come back as the text after the equals sign; force flags read 1
        ' as True and 0 as False.
        Dim Update As IniFileWrapper = UpdateFile("[File Version]", "version = 3.1",
            "[Hardware]", "Device Type = 4K2USB3",
            "[Device Firmware]", "USB Controller = fx3.img", "Video Processor = fpga.bin", "EDID = edid.bin", "EDIDHD = edidhd.bin",
            "[Device Version]", "USB Controller = 1.2", "Video Processor = 2.3", "EDID = 4",
            "[Force Update]", "USB Controller = 1", "Video Processor = 0", "EDID = 1", "Force = 0")

        Assert.Equal("3.1", Update.FileVersion)
        Assert.Equal(DeviceType.HDMI_4K_2_USB3, Update.HardwareType)
        Assert.Equal("fx3.img", Update.USBControllerFirmwareFile)
        Assert.Equal("fpga.bin", Update.VideoProcessorFirmwareFile)
        Assert.Equal("edid.bin", Update.EDIDFile)
        Assert.Equal("edidhd.bin", Update.EDIDHDFile)
        Assert.Equal("1.2", Update.USBControllerFirmwareVersion)
        Assert.Equal("2.3", Update.VideoProcessorFirmwareVersion)
        Assert.Equal("4", Update.EDIDVersion)
        Assert.True(Update.ForceUSBControllerUpdate)
        Assert.False(Update.ForceVideoProcessorUpdate)
        Assert.True(Update.ForceEDIDUpdate)
        Assert.False(Update.ForceUpdate)
    End Sub

    <Fact>
    Public Sub NamesEachModelWhateverItsSpacingAndCase()
        ' Spacing and case don't count, and short names such as DVIUSB and Share still map; Share
        ' on its own means the dual model.
        Dim Models = {("DVIUSB", DeviceType.DVI_2_USB3), ("4k2usb3", DeviceType.HDMI_4K_2_USB3),
            ("VGA 2 USB3", DeviceType.VGA_2_USB3), ("sdi2usb3", DeviceType.SDI_2_USB3),
            ("Miroria Hub", DeviceType.MIRORIAHUB), ("Share", DeviceType.SHARE_DUAL),
            ("share - single", DeviceType.SHARE_SINGLE)}
        For Each Model In Models
            Assert.Equal(Model.Item2, UpdateFile("[Hardware]", "Device Type = " & Model.Item1).HardwareType)
        Next
    End Sub

    <Fact>
    Public Sub MistakesInTheFileStayHarmless()
        ' A file that does not exist throws nothing here and reads as an unknown device, an empty
        ' version and no forced update.
        Dim Missing As New IniFileWrapper(Path.Combine(Path.GetTempPath(), "no such update file.ini"))
        Assert.Equal(DeviceType.UnknownDevice, Missing.HardwareType)
        Assert.Equal("", Missing.FileVersion)
        Assert.False(Missing.ForceUpdate)

        ' A blank model and one that is not in the list both give UnknownDevice rather than an
        ' error.
        Assert.Equal(DeviceType.UnknownDevice, UpdateFile("[Hardware]", "Device Type =").HardwareType)
        Assert.Equal(DeviceType.UnknownDevice, UpdateFile("[Hardware]", "Device Type = HD2USB3").HardwareType)

        ' Among these values only 1 turns a flag on: blank, yes and 2 all read as False.
        Dim Flags As IniFileWrapper = UpdateFile("[Force Update]", "USB Controller =", "Video Processor = yes", "EDID = 2", "Force = 1")
        Assert.False(Flags.ForceUSBControllerUpdate)
        Assert.False(Flags.ForceVideoProcessorUpdate)
        Assert.False(Flags.ForceEDIDUpdate)
        Assert.True(Flags.ForceUpdate)
    End Sub

End Class
