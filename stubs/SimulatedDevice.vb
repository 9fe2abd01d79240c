' Stand-in for the hardware: a simulated USB device. A SYRILIA device answers the library's HID
' commands with its FX3, FPGA and I2C registers and its SPI flash; a keyboard only shows its HID
' interface; an FX3 waiting in its bootloader is reached through CyUSB and has no HID interface.
Imports VBLibraries.Command.HIDCommand

Public Class SimulatedDevice

    Private Const SECTOR_SIZE As Integer = 65536
    Private Const MAX_READ As Integer = 59
    Private Const MAX_WRITE As Integer = 56
    Private Const FPGA_CONTROL As Byte = 3
    Private Const FPGA_REGISTER_COUNT As Integer = 16
    Private Const RESET_REGISTER As Byte = &HFF
    Private Const LAYOUT_REGISTER As Byte = 2
    Private Const LAST_FX3_REGISTER As Byte = &HC
    ' The HDMI receiver answers on the I2C addresses of its register maps.
    Private Shared ReadOnly I2CDevices As Byte() = {&H98, &H80, &H7C, &H4C, &H64, &H6C, &H68, &H44}
    Private Shared ReadOnly BootProducts As Integer() = {&HF0, &HF1, &HF3, &H4720}
    Private Shared LastInstance As Integer = 0

    Public ReadOnly VendorID As Integer
    Public ReadOnly ProductID As Integer
    Public ReadOnly IsKeyboard As Boolean
    Private ReadOnly Instance As Integer
    Public ReadOnly FX3Registers(255) As Byte
    Public ReadOnly FPGARegisters(FPGA_REGISTER_COUNT - 1) As Byte
    Public ReadOnly I2CRegisters As New Dictionary(Of Byte, Byte())
    Public ReadOnly Flash As Byte()
    Public BootLoaderRunning As Boolean
    Friend ResetRequested As Boolean
    Friend Connection As Integer

    ''' <summary>
    ''' FlashLayout is what FX3 register 2 reads: 0 M25P40 (512 KiB), 1 M25P80 (1 MiB), 2 W25Q16
    ''' (2 MiB). The flash starts erased.
    ''' </summary>
    Public Sub New(ByVal VendorID As Integer, ByVal ProductID As Integer, Optional ByVal FlashLayout As Byte = 2, Optional ByVal IsKeyboard As Boolean = False)
        Me.VendorID = VendorID
        Me.ProductID = ProductID
        Me.IsKeyboard = IsKeyboard
        LastInstance += 1
        Instance = LastInstance
        Flash = New Byte((SECTOR_SIZE * 8 << FlashLayout) - 1) {}
        For Index As Integer = 0 To Flash.Length - 1
            Flash(Index) = &HFF
        Next
        FX3Registers(LAYOUT_REGISTER) = FlashLayout
        FX3Registers(3) = &HFF
        For Each Address As Byte In I2CDevices
            I2CRegisters(Address) = New Byte(255) {}
        Next
        BootLoaderRunning = IsBootloader
    End Sub

    ''' <summary>
    ''' An FX3 in its bootloader: Cypress's vendor ID with one of the boot product IDs.
    ''' </summary>
    Public ReadOnly Property IsBootloader As Boolean
        Get
            Return VendorID = &H4B4 AndAlso Array.IndexOf(BootProducts, ProductID) >= 0
        End Get
    End Property

    ''' <summary>
    ''' The path of the HID interface, as Windows names it; Nothing for a device without one.
    ''' </summary>
    Public ReadOnly Property HidPath As String
        Get
            If IsBootloader Then
                Return Nothing
            End If
            Return String.Format("\\?\hid#vid_{0:x4}&pid_{1:x4}&mi_{2}#7&{3:x8}&0&0000#{{4d1e55b2-f16f-11cf-88cb-001111000030}}", VendorID, ProductID, If(IsKeyboard, "00", "02"), Instance)
        End Get
    End Property

    Public ReadOnly Property PNPDeviceID As String
        Get
            Return String.Format("USB\VID_{0:X4}&PID_{1:X4}\6&{2:X8}&0&1", VendorID, ProductID, Instance)
        End Get
    End Property

    ''' <summary>
    ''' Carries out one command (number, parameter length, parameters) and gives the answer (the
    ''' command's number, a status, the data length and the data).
    ''' </summary>
    Public Function Execute(ByVal Command As Byte()) As Byte()
        Dim Data As Byte() = {}
        Dim Status As ErrorCode = ErrorCode.HID_ACK
        Dim P As Byte() = {}
        If Command.Length < 2 OrElse Command(1) > Command.Length - 2 Then
            Status = ErrorCode.HID_BAD_LENGTH
        Else
            P = New Byte(Command(1) - 1) {}
            Array.Copy(Command, 2, P, 0, P.Length)
            Select Case Command(0)
                Case 1
                    Status = ReadFX3(P, Data)
                Case 2
                    Status = WriteFX3(P)
                Case 3
                    Status = ReadI2C(P, Data)
                Case 4
                    Status = WriteI2C(P)
                Case 5
                    Status = ReadFlash(P, Data)
                Case 6
                    Status = WriteFlash(P)
                Case 7
                    Status = EraseSector(P)
                Case 8
                    Status = ReadFPGA(P, Data)
                Case 9
                    Status = WriteFPGA(P)
                Case Else
                    Status = ErrorCode.HID_BAD_CMD_NUM
            End Select
        End If
        Dim Answer(Data.Length + 2) As Byte
        Answer(0) = Command(0)
        Answer(1) = CByte(Status)
        Answer(2) = CByte(Data.Length)
        Array.Copy(Data, 0, Answer, 3, Data.Length)
        Return Answer
    End Function

    Private Function IsFX3Register(ByVal Register As Byte) As Boolean
        Return Register <= LAST_FX3_REGISTER OrElse Register = RESET_REGISTER
    End Function

    Private Function ReadFX3(ByVal P As Byte(), ByRef Data As Byte()) As ErrorCode
        If P.Length <> 1 Then Return ErrorCode.HID_BAD_LENGTH
        If Not IsFX3Register(P(0)) Then Return ErrorCode.HID_BAD_ADDR
        Data = {FX3Registers(P(0))}
        Return ErrorCode.HID_ACK
    End Function

    ''' <summary>
    ''' Register 2 names the flash chip and cannot be written. Writing 1 to register 0xFF resets
    ''' the device once the answer is out.
    ''' </summary>
    Private Function WriteFX3(ByVal P As Byte()) As ErrorCode
        If P.Length <> 2 Then Return ErrorCode.HID_BAD_LENGTH
        If Not IsFX3Register(P(0)) Then Return ErrorCode.HID_BAD_ADDR
        If P(0) = LAYOUT_REGISTER Then Return ErrorCode.HID_REG_ACCES_NOT_SUPPORTED
        If P(0) = RESET_REGISTER Then
            ResetRequested = (P(1) = 1)
        Else
            FX3Registers(P(0)) = P(1)
        End If
        Return ErrorCode.HID_ACK
    End Function

    Private Function ReadI2C(ByVal P As Byte(), ByRef Data As Byte()) As ErrorCode
        If P.Length <> 2 Then Return ErrorCode.HID_BAD_LENGTH
        If Not I2CRegisters.ContainsKey(P(0)) Then Return ErrorCode.HID_I2C_NO_ANSWER
        Data = {I2CRegisters(P(0))(P(1))}
        Return ErrorCode.HID_ACK
    End Function

    Private Function WriteI2C(ByVal P As Byte()) As ErrorCode
        If P.Length <> 3 Then Return ErrorCode.HID_BAD_LENGTH
        If Not I2CRegisters.ContainsKey(P(0)) Then Return ErrorCode.HID_I2C_NO_ANSWER
        I2CRegisters(P(0))(P(1)) = P(2)
        Return ErrorCode.HID_ACK
    End Function

    Private Shared Function FlashAddress(ByVal P As Byte()) As Integer
        Return (CInt(P(0)) << 16) Or (CInt(P(1)) << 8) Or P(2)
    End Function

    Private Function ReadFlash(ByVal P As Byte(), ByRef Data As Byte()) As ErrorCode
        If P.Length <> 4 Then Return ErrorCode.HID_BAD_LENGTH
        If P(3) = 0 OrElse P(3) > MAX_READ Then Return ErrorCode.HID_BAD_DATA_LENGTH
        Dim Address As Integer = FlashAddress(P)
        If Address + P(3) > Flash.Length Then Return ErrorCode.HID_BAD_ADDR
        Data = New Byte(P(3) - 1) {}
        Array.Copy(Flash, Address, Data, 0, Data.Length)
        Return ErrorCode.HID_ACK
    End Function

    ''' <summary>
    ''' Programming NOR flash can only clear bits, so a byte not erased first keeps its zeros.
    ''' </summary>
    Private Function WriteFlash(ByVal P As Byte()) As ErrorCode
        Dim Count As Integer = P.Length - 3
        If Count < 1 OrElse Count > MAX_WRITE Then Return ErrorCode.HID_BAD_DATA_LENGTH
        Dim Address As Integer = FlashAddress(P)
        If Address + Count > Flash.Length Then Return ErrorCode.HID_BAD_ADDR
        For Index As Integer = 0 To Count - 1
            Flash(Address + Index) = Flash(Address + Index) And P(3 + Index)
        Next
        Return ErrorCode.HID_ACK
    End Function

    Private Function EraseSector(ByVal P As Byte()) As ErrorCode
        If P.Length <> 1 Then Return ErrorCode.HID_BAD_LENGTH
        If (P(0) + 1) * SECTOR_SIZE > Flash.Length Then Return ErrorCode.HID_BAD_ADDR
        For Index As Integer = P(0) * SECTOR_SIZE To (P(0) + 1) * SECTOR_SIZE - 1
            Flash(Index) = &HFF
        Next
        Return ErrorCode.HID_ACK
    End Function

    Private Function ReadFPGA(ByVal P As Byte(), ByRef Data As Byte()) As ErrorCode
        If P.Length <> 3 Then Return ErrorCode.HID_BAD_LENGTH
        If P(2) = 0 OrElse P(2) > MAX_READ Then Return ErrorCode.HID_BAD_DATA_LENGTH
        If P(0) <> FPGA_CONTROL OrElse CInt(P(1)) + P(2) > FPGA_REGISTER_COUNT Then Return ErrorCode.HID_BAD_ADDR
        Data = New Byte(P(2) - 1) {}
        Array.Copy(FPGARegisters, P(1), Data, 0, Data.Length)
        Return ErrorCode.HID_ACK
    End Function

    Private Function WriteFPGA(ByVal P As Byte()) As ErrorCode
        Dim Count As Integer = P.Length - 2
        If Count < 1 Then Return ErrorCode.HID_BAD_DATA_LENGTH
        If P(0) <> FPGA_CONTROL OrElse P(1) + Count > FPGA_REGISTER_COUNT Then Return ErrorCode.HID_BAD_ADDR
        Array.Copy(P, 2, FPGARegisters, P(1), Count)
        Return ErrorCode.HID_ACK
    End Function

End Class
