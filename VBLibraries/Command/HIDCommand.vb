Namespace Command

    ''' <summary>
    ''' Builds the commands that a SYRILIA device takes and reads its answers. A command is its
    ''' number, the length of its parameters and the parameters; an answer is the number of the
    ''' command it answers, a status, the length of its data and the data. Both fit one 64-byte
    ''' report: a write carries at most 56 data bytes and a read asks for at most 59.
    ''' </summary>
    Public Class HIDCommand

        ''' <summary>
        ''' A device answers with one of the codes up to HID_FPGA_NOT_CONFIGURED. HID_ACK and
        ''' HID_NO_ERROR are the same success. The last two are the host's own and never come from a
        ''' device.
        ''' </summary>
        Public Enum ErrorCode
            HID_NO_ERROR = 0
            HID_ACK = 0
            HID_BAD_CMD_NUM = 1
            HID_BAD_LENGTH = 2
            HID_BAD_ADDR = 3
            HID_BUSY = 4
            HID_TOO_BAD = 5
            HID_BAD_DATA_LENGTH = 6
            HID_SPI_FAIL = 7
            HID_I2C_NO_ANSWER = 8
            HID_I2C_COMM_FAILED = 9
            HID_NOT_SUPPORTED = 10
            HID_REG_ACCES_NOT_SUPPORTED = 11
            HID_FPGA_NOT_CONFIGURED = 12
            HID_NO_RESPONSE_OR_INVALID = &H100
            HID_PC_EXCEPTION = &H101
        End Enum

        Public Enum SPILocationDesc
            EDID
            EDIDHD
            FX3
            FPGA
            FPGA2
        End Enum

        Public Enum HDMIRxMap
            IO
            CEC
            INFO
            DPLL
            KSV
            EDID
            HDMI
            CP
        End Enum

        Public Structure VideoFormat
            Public ActivesPixel As UShort
            Public ActiveLinesF0 As UShort
            Public Locked As Byte
        End Structure

        ''' <summary>
        ''' A region of the SPI flash, in whole 64 KiB sectors. Size is what a file may fill: an FPGA
        ''' region keeps its first 256-byte page for the header.
        ''' </summary>
        Public Class SPIEPROMLocation
            Public FirstSector As ULong
            Public LastSector As ULong
            Public FirstAddressActive As ULong
            Public Size As ULong
            Public Dextination As SPILocationDesc
        End Class

        Private Const SECTOR_SIZE As ULong = 65536
        Private Const FPGA_HEADER_SIZE As ULong = 256
        Private Const EDID_SIZE As ULong = 256
        Private Const ANSWER_HEADER_LENGTH As Integer = 3

        Private Const CMD_GET_FX3_REGISTER As Byte = &H1
        Private Const CMD_SET_FX3_REGISTER As Byte = &H2
        Private Const CMD_GET_I2C_REGISTER As Byte = &H3
        Private Const CMD_SET_I2C_REGISTER As Byte = &H4
        Private Const CMD_READ_SPI As Byte = &H5
        Private Const CMD_WRITE_SPI As Byte = &H6
        Private Const CMD_ERASE_SPI_SECTOR As Byte = &H7
        Private Const CMD_READ_FPGA As Byte = &H8
        Private Const CMD_WRITE_FPGA As Byte = &H9

        ' M25P40, 512 KiB in sectors 0 to 7.
        Public ReadOnly FX3FirmwareInM25P40 As SPIEPROMLocation = Region(SPILocationDesc.FX3, 0, 3)
        Public ReadOnly FPGABitStreamInM25P40 As SPIEPROMLocation = Region(SPILocationDesc.FPGA, 4, 6)
        Public ReadOnly EDIDInM25P40 As SPIEPROMLocation = Region(SPILocationDesc.EDID, 7, 7)

        ' M25P80, 1 MiB in sectors 0 to 15.
        Public ReadOnly FX3FirmwareInM25P80 As SPIEPROMLocation = Region(SPILocationDesc.FX3, 0, 3)
        Public ReadOnly FPGABitStreamInM25P80 As SPIEPROMLocation = Region(SPILocationDesc.FPGA, 4, 13)
        Public ReadOnly EDIDInM25P80 As SPIEPROMLocation = Region(SPILocationDesc.EDID, 14, 14)
        Public ReadOnly EDIDHDInM25P80 As SPIEPROMLocation = Region(SPILocationDesc.EDIDHD, 15, 15)

        ' W25Q16, 2 MiB in sectors 0 to 31.
        Public ReadOnly FX3FirmwareInW25Q16 As SPIEPROMLocation = Region(SPILocationDesc.FX3, 0, 3)
        Public ReadOnly FPGABitStreamInW25Q16 As SPIEPROMLocation = Region(SPILocationDesc.FPGA, 4, 15)
        Public ReadOnly FPGA2BitStreamInW25Q16 As SPIEPROMLocation = Region(SPILocationDesc.FPGA2, 16, 30)
        Public ReadOnly EDIDInW25Q16 As SPIEPROMLocation = Region(SPILocationDesc.EDID, 31, 31)

        Private Shared Function Region(ByVal Destination As SPILocationDesc, ByVal FirstSector As ULong, ByVal LastSector As ULong) As SPIEPROMLocation
            Dim Location As New SPIEPROMLocation
            Location.Dextination = Destination
            Location.FirstSector = FirstSector
            Location.LastSector = LastSector
            Location.FirstAddressActive = FirstSector * SECTOR_SIZE
            Select Case Destination
                Case SPILocationDesc.EDID, SPILocationDesc.EDIDHD
                    Location.Size = EDID_SIZE
                Case SPILocationDesc.FPGA
                    Location.Size = (LastSector - FirstSector + 1UL) * SECTOR_SIZE - FPGA_HEADER_SIZE
                Case Else
                    Location.Size = (LastSector - FirstSector + 1UL) * SECTOR_SIZE
            End Select
            Return Location
        End Function

        Public Function BuildGetFX3Register(ByVal Register As Byte) As Byte()
            Return Build(CMD_GET_FX3_REGISTER, {Register})
        End Function

        Public Function BuildSetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As Byte()
            Return Build(CMD_SET_FX3_REGISTER, {Register, Value})
        End Function

        Public Function BuildGetI2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte) As Byte()
            Return Build(CMD_GET_I2C_REGISTER, {I2CAddress, Register})
        End Function

        Public Function BuildSetI2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Value As Byte) As Byte()
            Return Build(CMD_SET_I2C_REGISTER, {I2CAddress, Register, Value})
        End Function

        ''' <summary>
        ''' The 24-bit address goes high byte first, then the number of bytes to read (at most 59).
        ''' </summary>
        Public Function BuildReadSPIEEPROMFX3(ByVal Address As ULong, ByVal Len As Byte) As Byte()
            Return Build(CMD_READ_SPI, {CByte((Address >> 16) And &HFF), CByte((Address >> 8) And &HFF), CByte(Address And &HFF), Len})
        End Function

        ''' <summary>
        ''' The 24-bit address goes high byte first, then the data (at most 56 bytes).
        ''' </summary>
        Public Function BuildWriteSPIEEPROMFX3(ByVal Address As ULong, ByVal Data As Byte()) As Byte()
            Dim Parameters(Data.Length + 2) As Byte
            Parameters(0) = CByte((Address >> 16) And &HFF)
            Parameters(1) = CByte((Address >> 8) And &HFF)
            Parameters(2) = CByte(Address And &HFF)
            Array.Copy(Data, 0, Parameters, 3, Data.Length)
            Return Build(CMD_WRITE_SPI, Parameters)
        End Function

        Public Function BuildEraseEEPROMSectorSPIFX3(ByVal Sector As Byte) As Byte()
            Return Build(CMD_ERASE_SPI_SECTOR, {Sector})
        End Function

        Public Function BuildReadFPGA(ByVal Control As Byte, ByVal Register As Byte, ByVal Count As Byte) As Byte()
            Return Build(CMD_READ_FPGA, {Control, Register, Count})
        End Function

        Public Function BuildWriteFPGA(ByVal Control As Byte, ByVal Register As Byte, ByVal Values As Byte()) As Byte()
            Dim Parameters(Values.Length + 1) As Byte
            Parameters(0) = Control
            Parameters(1) = Register
            Array.Copy(Values, 0, Parameters, 2, Values.Length)
            Return Build(CMD_WRITE_FPGA, Parameters)
        End Function

        Private Shared Function Build(ByVal Command As Byte, ByVal Parameters As Byte()) As Byte()
            Dim Report(Parameters.Length + 1) As Byte
            Report(0) = Command
            Report(1) = CByte(Parameters.Length)
            Array.Copy(Parameters, 0, Report, 2, Parameters.Length)
            Return Report
        End Function

        Public Function ParseDeviceAnswer(ByVal Answer As Byte()) As ErrorCode
            Dim Data As Byte() = Nothing
            Return ParseDeviceAnswer(Answer, Data)
        End Function

        ''' <summary>
        ''' Gives the answer's status, with Data the bytes the device returned. An answer that is
        ''' missing, too short, answers no command, claims more data than it holds or carries a
        ''' status that no device sends is HID_NO_RESPONSE_OR_INVALID.
        ''' </summary>
        Public Function ParseDeviceAnswer(ByVal Answer As Byte(), ByRef Data As Byte()) As ErrorCode
            If Answer Is Nothing OrElse Answer.Length < ANSWER_HEADER_LENGTH OrElse Answer(0) = 0 _
                OrElse Answer(2) > Answer.Length - ANSWER_HEADER_LENGTH _
                OrElse Answer(1) > ErrorCode.HID_FPGA_NOT_CONFIGURED Then
                Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
            Data = New Byte(Answer(2) - 1) {}
            Array.Copy(Answer, ANSWER_HEADER_LENGTH, Data, 0, Data.Length)
            Return CType(Answer(1), ErrorCode)
        End Function

        ''' <summary>
        ''' The frame rate in hundredths of a hertz (6000 is 60.00 Hz): the line frequency over the
        ''' total line count of the standard timing with this many active lines, rounded. An active
        ''' line count without a standard timing gives 0.
        ''' </summary>
        Public Shared Function GetFrameRate(ByVal format As VideoFormat, ByVal lineFrequency As ULong) As ULong
            Dim TotalLines As ULong
            Select Case format.ActiveLinesF0
                Case 480
                    TotalLines = 525
                Case 576
                    TotalLines = 625
                Case 720
                    TotalLines = 750
                Case 1080
                    TotalLines = 1125
                Case 2160
                    TotalLines = 2250
                Case Else
                    Return 0
            End Select
            Return (lineFrequency * 100UL + TotalLines \ 2UL) \ TotalLines
        End Function

    End Class

End Namespace
