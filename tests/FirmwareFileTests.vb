''' <summary>
''' Checks that each firmware-file verifier accepts a file that starts with its own header and
''' rejects one in which a single header byte was changed. The EDID check must also reject a video
''' processor bitstream.
''' </summary>
Public Class FirmwareFileTests
    Inherits Bench

    <Fact>
    Public Sub EachCheckAcceptsItsHeaderOnly()
        Dim Syrilia As SYRILIA_2_USB3 = NewSyrilia()
        Dim Bitstream As Byte() = Enumerable.Repeat(CByte(&HFF), 16).Concat({CByte(&HAA), CByte(&H99), CByte(&H55), CByte(&H66), CByte(0)}).ToArray()
        Dim Edid As Byte() = {0, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, 0, 1}

        Assert.True(Syrilia.VerifyUsbControllerFirmware(FileOf({&H43, &H59, 0})))
        Assert.True(Syrilia.VerifyVideoProcessorFirmware(FileOf(Bitstream)))
        Assert.True(Syrilia.VerifyEdidFirmware(FileOf(Edid)))

        Assert.False(Syrilia.VerifyUsbControllerFirmware(FileOf({&H43, &H58, 0})))
        Bitstream(19) = &H67
        Assert.False(Syrilia.VerifyVideoProcessorFirmware(FileOf(Bitstream)))
        Edid(7) = 1
        Assert.False(Syrilia.VerifyEdidFirmware(FileOf(Edid)))
        Assert.False(Syrilia.VerifyEdidFirmware(FileOf(Bitstream)))
    End Sub

End Class
