Imports System.IO
Imports ErrorCode = VBLibraries.Command.HIDCommand.ErrorCode
Imports Location = VBLibraries.Command.HIDCommand.SPILocationDesc

Public Class FlashTests
    Inherits Bench

    ''' <summary>
    ''' Copies Length bytes of the simulated flash starting at Address; a range that runs past the
    ''' end comes back shorter.
    ''' </summary>
    Private Function FlashAt(ByVal Device As SimulatedDevice, ByVal Address As Integer, ByVal Length As Integer) As Byte()
        Return Device.Flash.Skip(Address).Take(Length).ToArray()
    End Function

    <Fact>
    Public Sub EachFlashLayoutHandsOutItsOwnRegions()
        ' For layouts 0, 1 and 2, these are the regions the library should hand out and the flash
        ' size in 64 KiB sectors. SimulatedDevice allocates 8 sectors shifted left by the layout,
        ' giving 8, 16 and 32.
        Dim Offered = {({Location.EDID, Location.FX3, Location.FPGA}, 8), ({Location.EDID, Location.EDIDHD, Location.FX3, Location.FPGA}, 16),
            ({Location.EDID, Location.FX3, Location.FPGA, Location.FPGA2}, 32)}
        Dim Device As SimulatedDevice = Nothing
        For Layout As Byte = 0 To 2
            Dim Syrilia As SYRILIA_2_USB3 = Open(Layout, Device)
            Dim Sectors As New List(Of ULong)
            ' Every value of the enum is requested. A region the layout does not offer must return
            ' Nothing and show the "Invalid SPI location!" message box.
            For Each Region As Location In [Enum].GetValues(GetType(Location))
                Dim Found As HIDCommand.SPIEPROMLocation = Syrilia.GetDeviceSPILocation(Region)
                If Offered(Layout).Item1.Contains(Region) Then
                    Assert.Equal(Region, Found.Dextination)
                    Assert.Equal(Found.FirstSector * 65536UL, Found.FirstAddressActive)
                    ' Each region starts on a sector boundary, and its size is at least 256 bytes
                    ' and fits within its own sectors.
                    Assert.InRange(Found.Size, 256UL, (Found.LastSector - Found.FirstSector + 1UL) * 65536UL)
                    For Sector As ULong = Found.FirstSector To Found.LastSector
                        Sectors.Add(Sector)
                    Next
                Else
                    Assert.Null(Found)
                    Assert.Equal("Invalid SPI location!", Messages.Last())
                End If
            Next
            ' No sector may belong to two regions, and the highest sector used must lie inside the
            ' flash.
            Assert.Equal(Sectors.Count, Sectors.Distinct().Count())
            Assert.InRange(Sectors.Max(), 0UL, CULng(Offered(Layout).Item2 - 1))
            Assert.Equal(0UL, Syrilia.GetDeviceSPILocation(Location.FX3).FirstAddressActive)
            ' Open plugs in a fresh device on each pass, so the previous one is detached first.
            SimulatedBus.Detach(Device)
        Next

        ' Layout 3 still starts up, but the library reports the flash as unsupported and gives no
        ' region.
        Assert.Null(Open(3).GetDeviceSPILocation(Location.FX3))
        Assert.Equal("Unsupported EEPROM", Messages.Last())
    End Sub

    <Fact>
    Public Sub ErasesProgramsBacksUpAndVerifiesARegion()
        Dim Device As SimulatedDevice = Nothing
        Dim Syrilia As SYRILIA_2_USB3 = Open(, Device)
        Dim Edid As HIDCommand.SPIEPROMLocation = Syrilia.GetDeviceSPILocation(Location.EDID)
        Dim Image As Byte() = RandomBytes(CInt(Edid.Size))
        Dim ImageFile As String = FileOf(Image)
        ' Zeroing ten bytes matters because WriteFlash only ANDs bits. Those zeros would survive
        ' programming, so the checks that follow only pass if the erase really resets them to
        ' 0xFF.
        Array.Clear(Device.Flash, CInt(Edid.FirstAddressActive), 10)

        Assert.True(Syrilia.SPILocationErase(Location.EDID))
        Assert.Equal(Enumerable.Repeat(CByte(&HFF), 65536), FlashAt(Device, CInt(Edid.FirstAddressActive), 65536))
        Assert.True(Syrilia.SPILocationProgramFromFile(Location.EDID, ImageFile))
        Dim Backup As String = Path.GetTempFileName()
        ' The image is exactly Edid.Size bytes, so the saved region must equal it byte for byte.
        Assert.True(Syrilia.SPILocationSaveAs(Edid, Backup))
        Assert.Equal(Image, File.ReadAllBytes(Backup))
        Assert.True(Syrilia.SPILocationVerifyFromFile(Edid, New ProgressBar, ImageFile))
        Assert.Empty(Messages)

        ' Flipping the low bit of byte 100 must fail verification. The message gives the absolute
        ' address, the region start plus 100, as six hex digits.
        Image(100) = Image(100) Xor CByte(1)
        Assert.False(Syrilia.SPILocationVerifyFromFile(Edid, New ProgressBar, FileOf(Image)))
        Assert.StartsWith(String.Format("Error at Address 0x{0:X6}:", Edid.FirstAddressActive + 100UL), Messages.Single())
    End Sub

    <Fact>
    Public Sub ReadsWritesAndErasesTheFlashDirectly()
        Dim Device As SimulatedDevice = Nothing
        Dim Syrilia As SYRILIA_2_USB3 = Open(, Device)
        Dim Data As Byte() = RandomBytes(56)
        Dim Read As Byte() = Nothing

        ' 56 bytes is MAX_WRITE and 59 is MAX_READ, the largest single transfers the simulated
        ' device accepts. Address &H20010 lies in sector 2, so erasing sector 2 brings it back to
        ' 0xFF.
        Assert.Equal(ErrorCode.HID_NO_ERROR, Syrilia.WriteSPIEEPROM(&H20010, Data))
        Assert.Equal(ErrorCode.HID_NO_ERROR, Syrilia.ReadSPIEEPROM(&H20010, 56, Read))
        Assert.Equal(Data, Read)
        Assert.Equal(ErrorCode.HID_NO_ERROR, Syrilia.EraseSPISector(2))
        Assert.Equal(ErrorCode.HID_NO_ERROR, Syrilia.ReadSPIEEPROM(&H20010, 59, Read))
        Assert.Equal(Enumerable.Repeat(CByte(&HFF), 59), Read)

        ' Layout 2 flash is &H200000 bytes. &H1FFFF0 plus 59 runs past the end, and sector 32
        ' would start at &H200000, so the device answers HID_BAD_ADDR to both.
        Assert.Equal(ErrorCode.HID_BAD_ADDR, Syrilia.ReadSPIEEPROM(&H1FFFF0, 59, Read))
        Assert.Equal(ErrorCode.HID_BAD_ADDR, Syrilia.EraseSPISector(32))
    End Sub

    ''' <summary>
    ''' Runs an upload and gives its action reports; the progress must end at 100.
    ''' </summary>
    Private Function Upload(ByVal Syrilia As SYRILIA_2_USB3, ByVal Run As Func(Of Boolean), ByVal Succeeds As Boolean) As List(Of String)
        Dim Reports As New List(Of String)
        ' Progress is only checked for a run that should succeed; a failing run may stop anywhere.
        Dim Progress As New List(Of Byte)
        AddHandler Syrilia.OnSYRILIAActionReport, Sub(Sender, Report) Reports.Add(Report)
        AddHandler Syrilia.OnTaskProgression, Sub(Sender, Percent) Progress.Add(Percent)
        Assert.Equal(Succeeds, Run())
        If Succeeds Then
            Assert.Equal(100, Progress.Last())
        End If
        Return Reports
    End Function

    <Fact>
    Public Sub UploadsTheUSBControllerFirmware()
        Dim Device As SimulatedDevice = Nothing
        Dim Syrilia As SYRILIA_2_USB3 = Open(, Device)
        Dim Image As Byte() = New Byte() {&H43, &H59}.Concat(RandomBytes(3000)).ToArray()
        ' &H3FFFF is the last byte of sector 3, well past the 3002-byte image. Reading 0xFF there
        ' afterwards shows that the upload erases through that byte.
        Device.Flash(&H3FFFF) = 0

        Dim Reports = Upload(Syrilia, Function() Syrilia.UploadUSBControllerFirmwareToEEPROM(FileOf(Image)), True)

        Assert.Equal({"Erasing USB Controller...", "Programming USB Controller...", "USB Controller Programmed!"}, Reports)
        Assert.Equal(Image, FlashAt(Device, 0, Image.Length))
        Assert.Equal(&HFF, Device.Flash(&H3FFFF))
    End Sub

    <Fact>
    Public Sub UploadsTheVideoProcessorIntoEitherRegion()
        Dim Device As SimulatedDevice = Nothing
        Dim Syrilia As SYRILIA_2_USB3 = Open(, Device)
        Dim Image As Byte() = RandomBytes(70000)

        Dim Reports = Upload(Syrilia, Function() Syrilia.UploadVideoProcessorToEEPROM(FileOf(Image)), True)
        Assert.Equal({"Erasing video processor...", "Programming video processor...", "video processor Programmed!"}, Reports)
        Dim Fpga As Integer = CInt(Syrilia.GetDeviceSPILocation(Location.FPGA).FirstAddressActive)
        ' 70000 is 0x00011170: the length least significant byte first, then the byte that brings
        ' the five to a sum of zero.
        Assert.Equal(New Byte() {&H70, &H11, &H1, &H0, &H7E}, FlashAt(Device, Fpga, 5))
        ' The image itself starts 256 bytes into the region, after the five header bytes checked
        ' above.
        Assert.Equal(Image, FlashAt(Device, Fpga + 256, Image.Length))
        ' Only bit 0 of FX3 register 4 is checked; it must be set after the upload.
        Assert.Equal(1, Device.FX3Registers(4) And 1)

        ' With 1 as the third argument, the image goes to the FPGA2 region instead, as the next
        ' line checks.
        Upload(Syrilia, Function() Syrilia.UploadVideoProcessorToEEPROM(FileOf(Image), "4K2USB3", 1), True)
        Assert.Equal(Image, FlashAt(Device, CInt(Syrilia.GetDeviceSPILocation(Location.FPGA2).FirstAddressActive), Image.Length))
    End Sub

    <Fact>
    Public Sub UploadsTheEdidAndRefusesOneTooBig()
        Dim Device As SimulatedDevice = Nothing
        Dim Syrilia As SYRILIA_2_USB3 = Open(, Device)
        Dim Image As Byte() = RandomBytes(256)

        Dim Reports = Upload(Syrilia, Function() Syrilia.UploadEdidToEEPROM(FileOf(Image), "4K2USB3"), True)
        Assert.Equal({"Erasing 4K2USB3 EDID...", "Programming 4K2USB3 EDID...", "4K2USB3 EDID Programmed!"}, Reports)
        Assert.Equal(Image, FlashAt(Device, CInt(Syrilia.GetDeviceSPILocation(Location.EDID).FirstAddressActive), 256))

        ' 257 bytes is one more than the 256 that just fit. The test expects the erase and
        ' programming reports, then a failure and a single message box; with no name given, the
        ' reports just say EDID.
        Reports = Upload(Syrilia, Function() Syrilia.UploadEdidToEEPROM(FileOf(RandomBytes(257))), False)
        Assert.Equal({"Erasing EDID...", "Programming EDID..."}, Reports)
        Assert.Equal("The image file is too big to fit in SPI EEPROM!", Messages.Single())
    End Sub

End Class
