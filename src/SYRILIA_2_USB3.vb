' Talks to a family of USB devices from a Windows Form: it finds one among the system's HID
' interfaces by vendor ID, product ID and interface path, opens it, and reads or writes registers
' on its USB controller, FPGA, I2C peripherals and SPI flash. Every register call passes through
' ExchangeReport, which writes an output report through a FileStream on the shared hidHandle and
' reads the reply by control transfer, retrying at both levels, while HIDCommand builds and parses
' the messages. Startup, FindTheHid or Connect must open the device first. Flash routines act on
' regions chosen by GetDeviceSPILocation, and a separate CyUSB path loads FX3 bootloader firmware.
Imports CyUSB
Imports System.Windows
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports VBLibraries
Imports VBLibraries.Command

Partial Public Class SYRILIA_2_USB3
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Plug and Play hardware ID prefixes that ReturnDeviceName and
    ''' IsSyriliaPresentInNonWorkingBootloaderDevice look for as substrings of each device's
    ''' PNPDeviceID. String.Contains is case-sensitive, so the hex digits here must keep the case
    ''' the system reports; they are written in upper case, e.g. PID_000A rather than PID_000a.
    ''' </summary>
    Public Const SYRILIA_OLD_PNPID = "USB\VID_04B4&PID_00FA"
    Public Const SYRILIA_GALVIRIX_PNPID = "USB\VID_2997&PID_0001"
    Public Const SYRILIA_DALMEVEL_PNPID = "USB\VID_2997&PID_0002"
    Public Const SYRILIA_GALVIRIX_4K_PNPID = "USB\VID_2997&PID_0004"
    Public Const SYRILIA_DALMEVEL_4K_PNPID = "USB\VID_2997&PID_0005"
    Public Const MIRORIA_DONGLE_PNPID = "USB\VID_2997&PID_0008"
    Public Const SYRILIA_GALVIRIX_VGA_PNPID = "USB\VID_2997&PID_0009"
    Public Const SYRILIA_DALMEVEL_VGA_PNPID = "USB\VID_2997&PID_000A"
    Public Const SYRILIA_GALVIRIX_SDI_PNPID = "USB\VID_2997&PID_000B"
    Public Const MIRORIA_HUB_PNPID = "USB\VID_2997&PID_000C"
    Public Const SYRILIA_GALVIRIX_SHARE_DUAL_PNPID = "USB\VID_2997&PID_000D"
    Public Const SYRILIA_GALVIRIX_SHARE_SINGLE_PNPID = "USB\VID_2997&PID_000E"
    Public Const SYRILIA_GALVIRIX_SHARE_SINGLE_REV2_PNPID = "USB\VID_2997&PID_000F"
    Public Const SYRILIA_GALVIRIX_HD2USB3_PNPID = "USB\VID_2997&PID_0010"
    Public Const SYRILIA_GALVIRIX_SHARE_DUAL_REV2_PNPID = "USB\VID_2997&PID_0014"
    ''' <summary>
    ''' The four boot IDs are checked only by IsSyriliaPresentInNonWorkingBootloaderDevice. The last
    ''' one, product 4720 under vendor 04B4, is also the product that DownloadFirmwareInSPIEEPROM
    ''' waits for after the boot programmer is loaded.
    ''' </summary>
    Public Const SYRILIA_BOOT1_PNPID = "USB\VID_04B4&PID_00F0"
    Public Const SYRILIA_BOOT2_PNPID = "USB\VID_04B4&PID_00F1"
    Public Const SYRILIA_BOOT3_PNPID = "USB\VID_04B4&PID_00F3"
    Public Const SYRILIA_BOOT4_PNPID = "USB\VID_04B4&PID_4720"



    ''' <summary>
    ''' NUBEROFRETRY is the attempt count both in ExchangeReport and in every register helper that
    ''' calls it. Because the two loops nest, a single register access can cost up to 5 x 5 = 25
    ''' report exchanges before it gives up. TIME_BETWEEN_RETRY is the value handed to
    ''' Utils.Time.Wait after a failed attempt.
    ''' </summary>
    Public Const NUBEROFRETRY As Integer = 5
    Public Const TIME_BETWEEN_RETRY As ULong = 50

    ''' <summary>
    ''' Besides the exact match in ReturnDeviceName, IsSyriliaPresent accepts this vendor by its
    ''' prefix alone.
    ''' </summary>
    Public Const SYRILIA_DRATAVIA_RIGEL_PNPID = "USB\VID_095D&PID_9203"

    ''' <summary>
    ''' Hex strings without a prefix. The Integer fields below parse them with AllowHexSpecifier so
    ''' they can be compared with the numeric IDs from HidD_GetAttributes.
    ''' </summary>
    Public Const US3VendorIdCypress As String = "04B4"
    Public Const US3ProductIdCypress As String = "00FA"

    Public Const US3VendorIdSyrilia As String = "2997"
    Public Const US3VendorIdDratavia As String = "095d"

    ''' <summary>
    ''' Lower-case digits such as "000a" parse exactly like upper case, so "000a" becomes 10 and
    ''' "0014" becomes 20.
    ''' </summary>
    Public Const US3ProductIGalvirix As String = "0001"
    Public Const US3ProductIDalmevel As String = "0002"
    Public Const US3ProductIGalvirix4K As String = "0004"
    Public Const US3ProductIDDalmevel4K As String = "0005"
    Public Const US3ProductIDMiroriaDongle As String = "0008"
    Public Const US3ProductIGalvirixVGA As String = "0009"
    Public Const US3ProductIDDalmevelVGA As String = "000a"
    Public Const US3ProductIGalvirixSDI As String = "000b"
    Public Const US3ProductIDMiroriaHub As String = "000c"
    Public Const US3ProductIGalvirixShareDual As String = "000d"
    Public Const US3ProductIGalvirixShareSingle As String = "000e"
    Public Const US3ProductIGalvirixShareSingleRev2 As String = "000f"
    Public Const US3ProductIGalvirixHD2USB3 As String = "0010"
    Public Const US3ProductIGalvirixShareDualRev2 As String = "0014"

    Public Const USB3ProductIDDratavia As String = "9203"

    ''' <summary>
    ''' AllowHexSpecifier reads the whole string as hex, so "04B4" gives 1204 and "00FA" gives 250.
    ''' That is the form the HIDD_ATTRIBUTES VendorID and ProductID fields are compared against.
    ''' </summary>
    Private VendorIDCypress As Integer = Int32.Parse(US3VendorIdCypress, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDCypress As Integer = Int32.Parse(US3ProductIdCypress, System.Globalization.NumberStyles.AllowHexSpecifier)

    ''' <summary>
    ''' "2997" parses to 10647 and "095d" to 2397. These vendor numbers select the accepted devices
    ''' in FindTheHid, Connect and ListSYRILIADevice.
    ''' </summary>
    Private VendorIDNIGENI As Integer = Int32.Parse(US3VendorIdSyrilia, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private VendorIDDratavia As Integer = Int32.Parse(US3VendorIdDratavia, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDGalvirix As Integer = Int32.Parse(US3ProductIGalvirix, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDDalmevel As Integer = Int32.Parse(US3ProductIDalmevel, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDGalvirix4K As Integer = Int32.Parse(US3ProductIGalvirix4K, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDDalmevel4K As Integer = Int32.Parse(US3ProductIDDalmevel4K, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDGalvirixVGA As Integer = Int32.Parse(US3ProductIGalvirixVGA, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDDalmevelVGA As Integer = Int32.Parse(US3ProductIDDalmevelVGA, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDGalvirixSDI As Integer = Int32.Parse(US3ProductIGalvirixSDI, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDMiroriaDongle As Integer = Int32.Parse(US3ProductIDMiroriaDongle, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDMiroriaHub As Integer = Int32.Parse(US3ProductIDMiroriaHub, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDGalvirixShareDual As Integer = Int32.Parse(US3ProductIGalvirixShareDual, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDGalvirixShareSingle As Integer = Int32.Parse(US3ProductIGalvirixShareSingle, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDGalvirixHD2USB3 As Integer = Int32.Parse(US3ProductIGalvirixHD2USB3, System.Globalization.NumberStyles.AllowHexSpecifier)
    Private ProductIDGalvirixShareDualRev2 As Integer = Int32.Parse(US3ProductIGalvirixShareDualRev2, System.Globalization.NumberStyles.AllowHexSpecifier)

    Private ProductIDDratavia As Integer = Int32.Parse(USB3ProductIDDratavia, System.Globalization.NumberStyles.AllowHexSpecifier)

    ''' <summary>
    ''' Passed to MessageBoxHIDErrorCode, where it only changes the wording for
    ''' HID_REG_ACCES_NOT_SUPPORTED (read, write or unspecified access).
    ''' </summary>
    Public Enum RequestType
        Read
        Write
        Unspecified
    End Enum

    ''' <summary>
    ''' Filled by GetUSB3ControllerVersion from two separate controller registers, and by
    ''' GetVideoProcessorVersion from the two nibbles of one register.
    ''' </summary>
    Public Structure version
        Public Major As Byte
        Public Minor As Byte
    End Structure


    ''' <summary>
    ''' OnSYRILIAActionReport carries user-facing progress text for erase, program and firmware
    ''' steps. OnDebugReport carries diagnostic text, including everything routed through
    ''' DebugWriteLine.
    ''' </summary>
    Public Event OnSYRILIAActionReport(ByVal Sender As Object, ByVal ActionDescription As String)
    Public Event OnDeviceConnected(ByVal Sender As Object, ByVal Device As String)
    Public Event OnDeviceDisconnected(ByVal Sender As Object, ByVal Device As String)
    Public Event OnDebugReport(ByVal Sender As Object, ByVal ReportMessage As String)
    ''' <summary>
    ''' Percent goes from 0 to 100 during SPI erase, program and save operations.
    ''' SPILocationVerifyFromFile updates a ProgressBar directly instead of raising this event.
    ''' </summary>
    Public Event OnTaskProgression(ByVal Sender As Object, ByVal Percent As Byte)
    ''' <summary>
    ''' OnRxReport receives the whole input report, including its leading report-ID byte. OnTxReport
    ''' receives the whole output report as it was written.
    ''' </summary>
    Public Event OnRxReport(ByVal Sender As Object, ByVal DataRx As Byte())
    Public Event OnTxReport(ByVal Sender As Object, ByVal DataTx As Byte())

    Private CyBootDevice As CyUSBDevice
    Private CyDeviceProgrammingInProgress As Boolean = False

    ''' <summary>
    ''' Filled by RegisterForDeviceNotifications during discovery and released by
    ''' StopReceivingDeviceNotifications in CloseConnection and Shutdown.
    ''' </summary>
    Private deviceNotificationHandle As IntPtr
    ''' <summary>
    ''' Set to True when the device path cannot be reopened for read and write after discovery. In
    ''' that case no FileStream is created, so SendReports cannot write.
    ''' </summary>
    Private exclusiveAccess As Boolean
    ''' <summary>
    ''' Wraps hidHandle once the device has been opened for read/write. SendReports writes output
    ''' reports through it, while replies are read with a control transfer on hidHandle rather than
    ''' through this stream.
    ''' </summary>
    Private fileStreamdevicedata As FileStream
    ''' <summary>
    ''' Shared by discovery, SendReports, ReceivedReports and CloseCommunications. Only one device
    ''' is open at a time, and FindTheHid or Connect replaces this handle when it runs.
    ''' </summary>
    Private hidHandle As SafeFileHandle
    Private hidUsage As String
    ''' <summary>
    ''' True once a matching interface has been opened. CloseCommunications and device-removal
    ''' messages clear it, and ReadFromDevice re-runs FindTheHid while it is False.
    ''' </summary>
    Private myDeviceDetected As Boolean
    ''' <summary>
    ''' Set to the interface path that was opened. It is compared against device-change messages and
    ''' reported in connect and disconnect events.
    ''' </summary>
    Private myDevicePathName As String
    Private MyDebugging As New Debugging
    Private MyDeviceManagement As New DeviceManagement
    Private MyHid As New Hid
    Private CommandBuilder As HIDCommand
    Private EnableLog As Boolean = True
    ''' <summary>
    ''' When False, DebugWriteLine drops its messages. Direct RaiseEvent OnDebugReport calls are not
    ''' affected.
    ''' </summary>
    Private EnableDebugConsoleWrite As Boolean = True

    ''' <summary>
    ''' CyUSB device list that the constructor builds. DownloadFirmwareInSPIEEPROM scans it for the
    ''' re-enumerated boot programmer, and GetDeviceInBootmodeList exposes it to callers.
    ''' </summary>
    Private usbDevices As USBDeviceList

    Public ReadOnly Property GetDeviceInBootmodeList() As USBDeviceList
        Get
            Return usbDevices
        End Get
    End Property

    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)

    ''' <summary>
    ''' Called from WndProc for WM_DEVICECHANGE messages. Arrival is only reported and does not
    ''' reconnect the device. Removal of the opened path raises OnDeviceDisconnected, but only if
    ''' the device had been marked detected.
    ''' </summary>
    Friend Sub OnDeviceChange(ByVal m As Message)
        Try
            If (m.WParam.ToInt32() = Hid.DBT_DEVICEARRIVAL) Then
                DebugWriteLine("A device has been attached.")
                ' DeviceNameMatch compares the message with myDevicePathName, so before any
                ' discovery the path is empty and nothing matches.
                If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName) = True) Then
                    RaiseEvent OnDebugReport(Me, "SYRILIA device attached.")
                End If
            ElseIf (m.WParam.ToInt32() = Hid.DBT_DEVICEREMOVECOMPLETE) Then
                DebugWriteLine("A device has been removed.")
                If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName) = True) Then
                    RaiseEvent OnDebugReport(Me, "SYRILIA device removed.")
                    If myDeviceDetected Then
                        RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
                    End If
                    ' The flag is cleared even though the handle is left alone. The next
                    ' ReadFromDevice then goes through FindTheHid again.
                    myDeviceDetected = False
                End If
            ElseIf (m.WParam.ToInt32() = Hid.DBT_DEVNODES_CHANGED) Then
                Console.WriteLine("A device has node changed.")
            End If

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the CyUSB list used for bootloader work and creates the HID helpers. No HID device is
    ''' opened here; Startup, FindTheHid or Connect does that.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The class GUID is set before USBDeviceList is constructed, so the list is built with
        ' this GUID already configured.
        CyUSB.CyConst.SetClassGuid("{CDBF8987-75F1-468e-8217-97197F88F773}")

        usbDevices = New USBDeviceList(CyConst.DEVICES_CYUSB)


        AddHandler usbDevices.DeviceAttached, AddressOf usbDevices_DeviceAdded
        AddHandler usbDevices.DeviceRemoved, AddressOf usbDevices_DeviceRemoved

        MyDebugging = New Debugging
        MyDeviceManagement = New DeviceManagement
        MyHid = New Hid
        CommandBuilder = New HIDCommand

        EnableDebugConsoleWrite = True

    End Sub
    ''' <summary>
    ''' Detaches the list handlers before the list reference is dropped, so the list no longer
    ''' refers to this form's methods. It does not close the HID handle or the stream;
    ''' CloseConnection or Shutdown does that.
    ''' </summary>
    Public Sub Terminate()
        MyDebugging = Nothing
        MyDeviceManagement = Nothing
        MyHid = Nothing
        If usbDevices IsNot Nothing Then
            RemoveHandler usbDevices.DeviceAttached, AddressOf usbDevices_DeviceAdded
            RemoveHandler usbDevices.DeviceRemoved, AddressOf usbDevices_DeviceRemoved
        End If
        usbDevices = Nothing
        CommandBuilder = Nothing
    End Sub

#Region "SYRILIA"
    ''' <summary>
    ''' Scans every HID interface the system reports and stops at the first accepted vendor/product
    ''' pair whose path contains "mi_02" or "mi_04". It keeps that handle and sets myDevicePathName,
    ''' then registers for device notifications, reads capabilities and reopens the path for
    ''' read/write with a FileStream. Returns whether a device was found.
    ''' </summary>
    Public Function FindTheHid(Optional ByVal logOndiscoveryOnly As Boolean = False) As Boolean
        ' Fixed 128-slot path array. The loop below visits slots until a match is found or all 128
        ' have been tried.
        Dim DevicePathName(127) As String
        Dim hidGuid As System.Guid
        Dim memberIndex As Integer
        Dim Result As Boolean
        Dim inputReportData As Byte() = Nothing
        Dim outputReportData As Byte() = Nothing
        Try

            ' Cleared first, so a failed search always reports False even if a device was open
            ' before.
            myDeviceDetected = False
            Hid.HidD_GetHidGuid(hidGuid)
            DebugWriteLine(MyDebugging.ResultOfAPICall("GetHidGuid"))
            DebugWriteLine("  GUID for system HIDs: " + hidGuid.ToString())


            Result = MyDeviceManagement.FindDeviceFromGuid(hidGuid, DevicePathName)
            If Result Then
                memberIndex = 0

                Do
                    ' Access value 0 opens the interface for attribute and capability queries
                    ' only. Read/write access is requested later, and only for the chosen path.
                    hidHandle = FileIO.CreateFile(DevicePathName(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)
                    DebugWriteLine(MyDebugging.ResultOfAPICall("CreateFile"))
                    DebugWriteLine("  Returned handle: " + hidHandle.ToString())
                    If (hidHandle.IsInvalid = False) Then
                        ' HidD_GetAttributes needs the Size member set to the structure size
                        ' before the call.
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)
                        Result = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)
                        If Result Then
                            DebugWriteLine("  HIDD_ATTRIBUTES structure filled without error.")
                            DebugWriteLine("  Structure size: " + CStr(MyHid.DeviceAttributes.Size))
                            DebugWriteLine("  Vendor ID: " + Hex(MyHid.DeviceAttributes.VendorID))
                            DebugWriteLine("  Product ID: " + Hex(MyHid.DeviceAttributes.ProductID))
                            DebugWriteLine("  Version Number: " + Hex(MyHid.DeviceAttributes.VersionNumber))

                            ' These are the accepted vendor and product pairs. The clause testing
                            ' ProductID <= &HFFFF admits every product ID a 16-bit attribute can
                            ' carry, so any device with vendor 2997 is accepted here and in
                            ' ListSYRILIADevice.
                            If ((MyHid.DeviceAttributes.VendorID = VendorIDCypress And MyHid.DeviceAttributes.ProductID = ProductIDCypress) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDGalvirix) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDDalmevel) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDGalvirix4K) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDDalmevel4K) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID <= &HFFFF) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDDratavia And MyHid.DeviceAttributes.ProductID = ProductIDDratavia)) Then

                                DebugWriteLine("  My device detected")
                                RaiseEvent OnDebugReport(Me, "Device detected: ")
                                RaiseEvent OnDebugReport(Me, "  Vendor ID = " + Hex(MyHid.DeviceAttributes.VendorID))
                                RaiseEvent OnDebugReport(Me, "  Product ID = " + Hex(MyHid.DeviceAttributes.ProductID))

                                ' The vendor/product test alone can accept several interfaces of
                                ' one device. Only a path containing "mi_02" or "mi_04" is used;
                                ' the comparison is case-sensitive.
                                If (DevicePathName(memberIndex).Contains("mi_02") Or DevicePathName(memberIndex).Contains("mi_04")) Then
                                    myDeviceDetected = True
                                    myDevicePathName = DevicePathName(memberIndex)
                                Else
                                    ' An accepted vendor on another interface is closed and the
                                    ' scan moves on with myDeviceDetected still False.
                                    hidHandle.Close()
                                End If
                            Else
                                myDeviceDetected = False
                                hidHandle.Close()
                            End If
                        Else
                            DebugWriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                            If myDeviceDetected Then
                                RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
                            End If

                            myDeviceDetected = False
                            hidHandle.Close()
                        End If
                    End If
                    ' The Loop Until condition ends the scan on the first match, so a later
                    ' matching interface is never considered by this method.
                    memberIndex += 1
                Loop Until ((myDeviceDetected = True) Or (memberIndex = DevicePathName.Length))
            End If

            ' Everything below runs only for the interface kept by the loop. Its zero-access
            ' handle is still open at this point.
            If Me.myDeviceDetected Then
                ' Notifications are tied to Me.Handle, which is why device-change messages arrive
                ' in this form's WndProc. The remaining setup only happens when registration
                ' succeeds.
                Result = MyDeviceManagement.RegisterForDeviceNotifications(Me.myDevicePathName, Me.Handle, hidGuid, Me.deviceNotificationHandle)
                Me.DebugWriteLine("RegisterForDeviceNotifications = " + CStr(Result))

                ' Capabilities are read through the zero-access handle. SendReports and
                ' ReceivedReports later size every report from these lengths.
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)
                If Result Then
                    RaiseEvent OnDebugReport(Me, "MyHid.Capabilities.OutputReportByteLength = " + CStr(Me.MyHid.Capabilities.OutputReportByteLength))
                    hidUsage = Me.MyHid.GetHidUsage(Me.MyHid.Capabilities)

                    GetInputReportBufferSize()


                    ' The query handle is closed and the same path is reopened with GENERIC_READ
                    ' and GENERIC_WRITE so that output reports can be written.
                    hidHandle.Close()
                    hidHandle = FileIO.CreateFile(Me.myDevicePathName, FileIO.GENERIC_READ Or FileIO.GENERIC_WRITE, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)
                    ' An invalid handle here means the read/write open was refused.
                    ' exclusiveAccess is set and no FileStream is created, so later writes fail in
                    ' SendReports.
                    If hidHandle.IsInvalid Then
                        exclusiveAccess = True
                        RaiseEvent OnDebugReport(Me, "The device is a system " + hidUsage + ".")
                        RaiseEvent OnDebugReport(Me, "Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.")
                        RaiseEvent OnDebugReport(Me, "Applications can access Feature reports only.")
                    Else
                        ' The stream buffer size is the input report length. A device with no
                        ' input report gets no stream, and SendReports then treats the stream as
                        ' missing.
                        If Me.MyHid.Capabilities.InputReportByteLength > 0 Then
                            Array.Resize(inputReportData, Me.MyHid.Capabilities.InputReportByteLength)
                            fileStreamdevicedata = New FileStream(hidHandle, System.IO.FileAccess.ReadWrite, inputReportData.Length, False)
                        End If
                        If Me.MyHid.Capabilities.OutputReportByteLength > 0 Then
                            Array.Resize(outputReportData, Me.MyHid.Capabilities.OutputReportByteLength)
                        End If

                        ' Connection is announced before the queue flush, so handlers run while
                        ' stale input reports may still be queued.
                        RaiseEvent OnDeviceConnected(Me, Me.myDevicePathName)


                        ' Discards input reports buffered before this session so the first
                        ' ExchangeReport reads a fresh reply.
                        Me.MyHid.FlushQueue(hidHandle)
                    End If
                End If

            Else
                ' With logOndiscoveryOnly set, the user-facing "Device not found." event is
                ' suppressed, but the DebugWriteLine message is still sent.
                If Not logOndiscoveryOnly Then
                    RaiseEvent OnDebugReport(Me, "Device not found.")
                End If
                DebugWriteLine(" Device not found.")
            End If
            ' Assigning the function name sets the return value; the Catch below rethrows, so
            ' callers see an exception rather than False on errors.
            FindTheHid = myDeviceDetected

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Like FindTheHid but opens one named interface. The path must equal an entry from the system
    ''' list exactly, and only the Cypress pair and vendor 2997 products 0001, 0002 and 0004 are
    ''' accepted. There is no mi_02/mi_04 check, so the caller chooses the interface, typically from
    ''' ListSYRILIADevice.
    ''' </summary>
    Public Function Connect(DevicePath As String, Optional ByVal logOndiscoveryOnly As Boolean = False) As Boolean
        Dim DevicePathName(127) As String
        Dim hidGuid As System.Guid
        Dim memberIndex As UInteger
        Dim Result As Boolean
        Dim inputReportData As Byte() = Nothing
        Dim outputReportData As Byte() = Nothing

        Try

            myDeviceDetected = False
            Hid.HidD_GetHidGuid(hidGuid)

            Result = MyDeviceManagement.FindDeviceFromGuid(hidGuid, DevicePathName)
            If Result Then
                memberIndex = 0

                Do
                    hidHandle = FileIO.CreateFile(DevicePathName(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)
                    If (hidHandle.IsInvalid = False) Then
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)
                        Result = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)
                        If Result Then
                            ' The vendor/product test and the path equality must both hold. A path
                            ' from ListSYRILIADevice whose product is outside these four pairs is
                            ' rejected here.
                            If (((MyHid.DeviceAttributes.VendorID = VendorIDCypress And MyHid.DeviceAttributes.ProductID = ProductIDCypress) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDGalvirix) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDDalmevel) _
                                Or (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDGalvirix4K)) And DevicePathName(memberIndex) = DevicePath) Then
                                myDeviceDetected = True
                                myDevicePathName = DevicePathName(memberIndex)
                            Else
                                myDeviceDetected = False
                                hidHandle.Close()
                            End If
                        Else
                            DebugWriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                            If myDeviceDetected Then
                                RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
                            End If
                            myDeviceDetected = False
                            hidHandle.Close()
                        End If
                    End If
                    memberIndex += 1
                Loop Until ((myDeviceDetected = True) Or (memberIndex = DevicePathName.Length))
            End If

            If Me.myDeviceDetected Then
                Result = MyDeviceManagement.RegisterForDeviceNotifications(Me.myDevicePathName, Me.Handle, hidGuid, Me.deviceNotificationHandle)
                Me.DebugWriteLine("RegisterForDeviceNotifications = " + CStr(Result))

                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)
                If Result Then
                    RaiseEvent OnDebugReport(Me, "MyHid.Capabilities.OutputReportByteLength = " + CStr(Me.MyHid.Capabilities.OutputReportByteLength))
                    hidUsage = Me.MyHid.GetHidUsage(Me.MyHid.Capabilities)
                    GetInputReportBufferSize()

                    hidHandle.Close()
                    ' Same reopen as in FindTheHid: the query handle is replaced by a read/write
                    ' handle on the chosen path.
                    hidHandle = FileIO.CreateFile(Me.myDevicePathName, FileIO.GENERIC_READ Or FileIO.GENERIC_WRITE, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    If hidHandle.IsInvalid Then
                        exclusiveAccess = True
                        RaiseEvent OnDebugReport(Me, "The device is a system " + hidUsage + ".")
                        RaiseEvent OnDebugReport(Me, "Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.")
                        RaiseEvent OnDebugReport(Me, "Applications can access Feature reports only.")
                    Else
                        If MyHid.Capabilities.InputReportByteLength > 0 Then
                            Array.Resize(inputReportData, MyHid.Capabilities.InputReportByteLength)
                            Try
                                ' The stream is opened write-only. That is enough because
                                ' SendReports only needs CanWrite and replies arrive through
                                ' GetInputReportViaControlTransfer. A failure is shown in a
                                ' message box and leaves the stream Nothing.
                                fileStreamdevicedata = New FileStream(hidHandle, System.IO.FileAccess.Write, inputReportData.Length, False)
                            Catch ex As Exception
                                MsgBox(ex.ToString)
                            End Try

                        End If
                        If MyHid.Capabilities.OutputReportByteLength > 0 Then
                            Array.Resize(outputReportData, MyHid.Capabilities.OutputReportByteLength)
                        End If

                        RaiseEvent OnDeviceConnected(Me, Me.myDevicePathName)

                        MyHid.FlushQueue(hidHandle)
                    End If
                End If

            Else
                DebugWriteLine(" Device not found.")
            End If
            Connect = myDeviceDetected

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Lists the paths of every accepted interface (the same vendor/product test as FindTheHid plus
    ''' the mi_02/mi_04 filter) without opening a session. Each probe handle is closed again.
    ''' Returns Nothing when none match or on any exception.
    ''' </summary>
    Public Function ListSYRILIADevice(Optional ByVal logOndiscoveryOnly As Boolean = False) As String()
        Dim DevicePathName(127) As String
        ' Local DeviceManagement and Hid instances keep this scan from overwriting
        ' MyHid.DeviceAttributes or hidHandle of an open session.
        Dim oMyDeviceManagement As New DeviceManagement
        Dim oMyHid As New Hid
        Dim inputReportData As Byte() = Nothing
        Dim OutputReportData As Byte() = Nothing
        Dim Result As Boolean
        Dim lhidGuid As System.Guid
        Dim lHidHandle As SafeFileHandle
        Dim i As Integer
        Dim li As Integer = 0
        ' Starts with one empty slot. The first match overwrites index 0, and later matches grow
        ' the array by ReDim Preserve.
        Dim lDevicePathName() As String = {""}

        Try

            Hid.HidD_GetHidGuid(lhidGuid)
            Result = oMyDeviceManagement.FindDeviceFromGuid(lhidGuid, DevicePathName)
            If Result = True Then
                i = 0
                Do
                    lHidHandle = FileIO.CreateFile(DevicePathName(i), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)
                    If (lHidHandle.IsInvalid = False) Then
                        oMyHid.DeviceAttributes.Size = Marshal.SizeOf(oMyHid.DeviceAttributes)
                        Result = Hid.HidD_GetAttributes(lHidHandle, oMyHid.DeviceAttributes)
                        If Result = True Then
                            If ((oMyHid.DeviceAttributes.VendorID = VendorIDCypress And oMyHid.DeviceAttributes.ProductID = ProductIDCypress) _
                            Or (oMyHid.DeviceAttributes.VendorID = VendorIDNIGENI And oMyHid.DeviceAttributes.ProductID = ProductIDGalvirix) _
                            Or (oMyHid.DeviceAttributes.VendorID = VendorIDNIGENI And oMyHid.DeviceAttributes.ProductID = ProductIDDalmevel) _
                            Or (oMyHid.DeviceAttributes.VendorID = VendorIDNIGENI And oMyHid.DeviceAttributes.ProductID = ProductIDGalvirix4K) _
                            Or (oMyHid.DeviceAttributes.VendorID = VendorIDNIGENI And oMyHid.DeviceAttributes.ProductID = ProductIDDalmevel4K) _
                            Or (oMyHid.DeviceAttributes.VendorID = VendorIDNIGENI And oMyHid.DeviceAttributes.ProductID <= &HFFFF) _
                            Or (oMyHid.DeviceAttributes.VendorID = VendorIDDratavia And oMyHid.DeviceAttributes.ProductID = ProductIDDratavia)) Then

                                ' Example: two adapters each exposing mi_02 give li = 2 and a
                                ' two-element array in enumeration order. Their other interfaces
                                ' are skipped.
                                If (DevicePathName(i).Contains("mi_02") Or DevicePathName(i).Contains("mi_04")) Then
                                    ReDim Preserve lDevicePathName(li)
                                    lDevicePathName(li) = DevicePathName(i)
                                    li += 1
                                End If
                                ' The probe handle is closed whether or not the path was recorded,
                                ' so the listing leaves no handles open.
                                lHidHandle.Close()
                            Else
                                lHidHandle.Close()
                            End If
                        Else
                            lHidHandle.Close()
                        End If
                    End If
                    i += 1
                Loop Until i = DevicePathName.Length
            End If

            ' li counts the recorded paths. Zero means the placeholder element was never filled,
            ' so Nothing is returned rather than {""}.
            If li > 0 Then
                ListSYRILIADevice = lDevicePathName
            Else
                ListSYRILIADevice = Nothing
            End If

        Catch ex As Exception
            ' The exception is displayed but not rethrown; callers such as IsDevicePresent simply
            ' get Nothing.
            Hid.DisplayException("ListSYRILIADevice", ex)
            ListSYRILIADevice = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Counts the entries from ListSYRILIADevice. Nothing and exceptions both give 0.
    ''' </summary>
    Public Function GetNumberOfSYRILIADevice() As Integer
        Dim lDevicePathName() As String

        Try
            lDevicePathName = ListSYRILIADevice()
            If lDevicePathName IsNot Nothing Then
                GetNumberOfSYRILIADevice = lDevicePathName.GetLength(0)
            Else
                GetNumberOfSYRILIADevice = 0
            End If

        Catch ex As Exception
            GetNumberOfSYRILIADevice = 0
        End Try
    End Function
    ''' <summary>
    ''' Tears down the session in dependency order: flush and close the stream that wraps hidHandle,
    ''' close the handle if still valid, then raise OnDeviceDisconnected if a device had been marked
    ''' detected, and finally clear the flag.
    ''' </summary>
    Private Sub CloseCommunications()
        ' Flush runs before Close so any buffered output report reaches the device before the
        ' handle goes away.
        If Me.fileStreamdevicedata IsNot Nothing Then
            Me.fileStreamdevicedata.Flush()
            Me.fileStreamdevicedata.Close()
            Me.fileStreamdevicedata = Nothing
        End If
        If ((hidHandle Is Nothing) = False) Then
            If (hidHandle.IsInvalid = False) Then
                hidHandle.Close()
            End If
        End If
        ' Raising only when detected keeps repeated calls from reporting the same disconnect
        ' twice.
        If Me.myDeviceDetected Then
            RaiseEvent OnDeviceDisconnected(Me, Me.myDevicePathName)
        End If
        myDeviceDetected = False
    End Sub
#End Region

#Region "Cypress EZ USB Download fx3 firmw to ram"
    Private Sub usbDevices_DeviceRemoved(ByVal Sender As Object, ByVal e As EventArgs)

    End Sub

    Private Sub usbDevices_DeviceAdded(ByVal Sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Loads CyBootProgrammer.img into the RAM of an FX3 running its bootloader. Returns False when
    ''' the device is Nothing, the bootloader is not running, the image is missing or DownloadFw
    ''' reports FAILED.
    ''' </summary>
    Private Function PrepareForFirmwareDownload(ByVal CyBootDevice As CyUSBDevice) As Boolean


        If CyBootDevice Is Nothing Then
            Return False
        End If

        ' CType to CyFX3Device requires the object to actually be an FX3 device; a different
        ' CyUSBDevice type makes the cast throw.
        Dim cyfxDevice As CyFX3Device = CType(CyBootDevice, CyFX3Device)

        If Not cyfxDevice.IsBootLoaderRunning() Then
            MessageBox.Show("Please reset your device to download firmware", "Bootloader is not running")
            Return False
        End If

        RaiseEvent OnSYRILIAActionReport(Me, "Downloading Cypress Boot Programmer...")
        My.Application.DoEvents()

        Dim errorCode As CyUSB.FX3_FWDWNLOAD_ERROR_CODE = CyUSB.FX3_FWDWNLOAD_ERROR_CODE.SUCCESS
        ' Now download the RAM firmware
        Dim firmwarePath As String = IO.Path.Combine(IO.Directory.GetParent(Application.ExecutablePath).FullName, "CyBootProgrammer.img")
        ' Second location, two directory levels above the executable's folder. It is tried only
        ' when the image is not beside the executable.
        Dim firmwarePath2 As String = IO.Path.Combine(IO.Directory.GetParent(Application.ExecutablePath).FullName, "..\\..\\CyBootProgrammer.img")

        Dim selectedFile As String = Nothing

        ' The first existing file wins: the copy beside the executable is preferred.
        If System.IO.File.Exists(firmwarePath) Then
            selectedFile = firmwarePath
        ElseIf System.IO.File.Exists(firmwarePath2) Then
            selectedFile = firmwarePath2
        Else
            MessageBox.Show("Can't find the file", "CyBootProgrammer.img")
            Return False
        End If

        ' The RAM target means the image runs until the device resets; the device then
        ' re-enumerates as the boot programmer.
        errorCode = cyfxDevice.DownloadFw(selectedFile, CyUSB.FX3_FWDWNLOAD_MEDIA_TYPE.RAM)

        RaiseEvent OnSYRILIAActionReport(Me, "Programming of Boot Programmer " + cyfxDevice.GetFwErrorString(errorCode))

        My.Application.DoEvents()

        ' Only the FAILED code stops here. Any other code, for example a non-success code that is
        ' not FAILED, still returns True after it has been reported.
        If errorCode = CyUSB.FX3_FWDWNLOAD_ERROR_CODE.FAILED Then
            Return False
        End If

        RaiseEvent OnSYRILIAActionReport(Me, "Waiting for Cypress Boot Programmer device to enumerate....")

        My.Application.DoEvents()

        Return True
    End Function

    ''' <summary>
    ''' Puts the boot programmer into RAM, waits for it to re-enumerate, then lets the user choose
    ''' an image to write to SPI flash through DownloadUserImgInSPIEEPROM.
    ''' </summary>
    Private Sub DownloadFirmwareInSPIEEPROM(ByVal CyBootDevice As CyUSBDevice)
        Dim dev As CyFX3Device = Nothing
        ' Allows at most ten passes. Each pass first calls Utils.Time.Wait(1000), and the tenth
        ' pass returns before scanning, so the list is checked nine times.
        Dim timeout As Integer = 10
        If Not PrepareForFirmwareDownload(CyBootDevice) Then
            Exit Sub
        End If

        ' On timeout the method returns silently without raising a report event.
        Do
            Utils.Time.Wait(1000)
            timeout -= 1
            If timeout = 0 Then
                Exit Sub
            End If

            ' dev keeps the last device examined. Exit For leaves it pointing at the 0x4720 device
            ' when one is found.
            For i As Integer = 0 To usbDevices.Count - 1
                dev = CType(usbDevices(i), CyFX3Device)

                If dev IsNot Nothing Then
                    ' Product 0x4720 is the ID in SYRILIA_BOOT4_PNPID, the boot programmer after
                    ' it re-enumerates.
                    If dev.ProductID = &H4720 Then
                        Exit For
                    End If
                End If
            Next

            ' Re-checked outside the For loop because dev may instead be the last non-matching
            ' entry when no boot programmer is present yet.
            If dev IsNot Nothing AndAlso dev.ProductID = &H4720 Then
                Exit Do
            End If

        Loop

        ' dev is passed ByRef; DownloadUserImgInSPIEEPROM handles a Nothing device by reporting a
        ' cancelled operation.
        DownloadUserImgInSPIEEPROM(dev)
    End Sub

    ''' <summary>
    ''' Returns True only when DownloadFw gives code 0. Failures are reported through
    ''' OnSYRILIAActionReport rather than a message box.
    ''' </summary>
    Public Function DowloadFx3FirmwareToRAM(ByVal CyBootDevice As CyUSBDevice, ByVal Firmware As String) As Boolean
        Dim cyfxDevice As CyFX3Device

        ' A Nothing device or an object that is not an FX3 yields False without any report event.
        If CyBootDevice Is Nothing Then
            Return False
        End If

        cyfxDevice = CType(CyBootDevice, CyFX3Device)

        If cyfxDevice Is Nothing Then
            Return False
        End If


        ' Unlike PrepareForFirmwareDownload, a stopped bootloader is reported through the action
        ' event instead of a message box.
        If Not cyfxDevice.IsBootLoaderRunning() Then
            RaiseEvent OnSYRILIAActionReport(Me, "Please reset your device to download firmware")
            Return False
        End If

        If cyfxDevice IsNot Nothing Then
            Dim errorCode As CyUSB.FX3_FWDWNLOAD_ERROR_CODE = 0

            RaiseEvent OnSYRILIAActionReport(Me, "Programming RAM of " & cyfxDevice.FriendlyName)
            My.Application.DoEvents()

            ' Firmware is a file path passed straight to DownloadFw; its existence is not checked
            ' here.
            errorCode = cyfxDevice.DownloadFw(Firmware, CyUSB.FX3_FWDWNLOAD_MEDIA_TYPE.RAM)

            My.Application.DoEvents()

            If errorCode = 0 Then
                Return True
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Firmware Download Error = " & errorCode.ToString())
            End If

        End If

        Return False

    End Function

#End Region

#Region "Cypress EZ USB flash fx3 firmware to SPI EEPROM"

    ''' <summary>
    ''' Asks the user for an .img file and writes it to the FX3's SPI flash with DownloadFw. Results
    ''' are reported both as an action event and in a message box.
    ''' </summary>
    Public Sub DownloadUserImgInSPIEEPROM(ByRef Fx3 As CyFX3Device)
        Dim errorCode As CyUSB.FX3_FWDWNLOAD_ERROR_CODE = CyUSB.FX3_FWDWNLOAD_ERROR_CODE.FAILED


        ' The dialog is created on each call, so no previous selection carries over between calls.
        Dim OpenFileDialog1 As New OpenFileDialog
        OpenFileDialog1.Filter = "Firmware Image files (*.img) | *.img"
        ' A Nothing device and a cancelled dialog take the same branch and are both reported as
        ' "User Cancelled operation".
        If Fx3 IsNot Nothing AndAlso OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then

            RaiseEvent OnSYRILIAActionReport(Me, "Programming of SPI FLASH in Progress...")
            My.Application.DoEvents()

            ' Fx3 must be running the boot programmer for an SPIFLASH download, which is why
            ' DownloadFirmwareInSPIEEPROM waits for product 0x4720 first.
            errorCode = Fx3.DownloadFw(OpenFileDialog1.FileName, CyUSB.FX3_FWDWNLOAD_MEDIA_TYPE.SPIFLASH)

            RaiseEvent OnSYRILIAActionReport(Me, "Programming of SPI FLASH " & Fx3.GetFwErrorString(errorCode))

            If (errorCode = CyUSB.FX3_FWDWNLOAD_ERROR_CODE.SUCCESS) Then
                MsgBox("Programming of SPI FLASH Success!")
            Else
                MsgBox("Programming of SPI FLASH " & Fx3.GetFwErrorString(errorCode))
            End If

            My.Application.DoEvents()
        Else
            RaiseEvent OnSYRILIAActionReport(Me, "User Cancelled operation")
            My.Application.DoEvents()
        End If
        ' The filename is cleared on the dialog object only and does not affect the write that
        ' already happened.
        OpenFileDialog1.FileName = ""
    End Sub

#End Region


    ''' <summary>
    ''' Forwards to OnDebugReport only while EnableDebugConsoleWrite is True.
    ''' </summary>
    Public Sub DebugWriteLine(ByVal message As String)
        If EnableDebugConsoleWrite Then
            RaiseEvent OnDebugReport(Me, message)
        End If
    End Sub

    ''' <summary>
    ''' Returns a display name for the first device in the system list that matches a known ID.
    ''' Inside each device the checks run in the order written. Returns "Custom firmware" if the
    ''' list has no known ID, and Nothing if the list is Nothing or an exception occurs.
    ''' </summary>
    Public Shared Function ReturnDeviceName() As String
        Try
            Dim List As List(Of Device)
            List = Device.GetAllDevices()
            If List IsNot Nothing Then
                For Each item As Device In List
                    ' Matching is by substring, so a PNPDeviceID with any suffix after the product
                    ' ID still matches. Product IDs have four digits, so one ID cannot be a prefix
                    ' of another.
                    If item.PNPDeviceID.Contains(SYRILIA_OLD_PNPID) Then
                        Return ("Cypress")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_PNPID) Or item.PNPDeviceID.Contains(SYRILIA_DALMEVEL_PNPID) Then
                        Return ("DVIUSB")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_4K_PNPID) Or item.PNPDeviceID.Contains(SYRILIA_DALMEVEL_4K_PNPID) Then
                        Return ("4K2USB3")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_VGA_PNPID) Or item.PNPDeviceID.Contains(SYRILIA_DALMEVEL_VGA_PNPID) Then
                        Return ("VGA2USB3")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_SDI_PNPID) Then
                        Return ("SDI2USB3")
                    ElseIf item.PNPDeviceID.Contains(MIRORIA_DONGLE_PNPID) Then
                        Return ("MIRORIA DONGLE")
                    ElseIf item.PNPDeviceID.Contains(MIRORIA_HUB_PNPID) Then
                        Return ("MIRORIA HUB")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_SHARE_DUAL_PNPID) Then
                        Return ("SHARE - DUAL VIDEO")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_SHARE_DUAL_REV2_PNPID) Then
                        Return ("SHARE1 - REV2")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_SHARE_SINGLE_PNPID) Then
                        Return ("SHARE - SINGLE VIDEO")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_SHARE_SINGLE_REV2_PNPID) Then
                        Return ("SHARE2 - REV2")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_GALVIRIX_HD2USB3_PNPID) Then
                        Return ("HD2USB3")
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_DRATAVIA_RIGEL_PNPID) Then
                        Return ("DRATAVIA RIGEL")
                    End If
                Next
                ' Reached only after every device has been checked without a match.
                Return ("Custom firmware")
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Looks only at devices that Device.GetNonWorkingDevices returns. True means one of the four
    ''' boot IDs is present among them. Exceptions are swallowed and the Boolean default False is
    ''' returned.
    ''' </summary>
    Public Shared Function IsSyriliaPresentInNonWorkingBootloaderDevice() As Boolean
        Try
            Dim List As List(Of Device)
            List = Device.GetNonWorkingDevices()
            If List IsNot Nothing Then
                For Each item As Device In List
                    If item.PNPDeviceID.Contains(SYRILIA_BOOT1_PNPID) Then
                        Return (True)
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_BOOT2_PNPID) Then
                        Return (True)
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_BOOT3_PNPID) Then
                        Return (True)
                    ElseIf item.PNPDeviceID.Contains(SYRILIA_BOOT4_PNPID) Then
                        Return (True)
                    End If
                Next
            End If
            Return (False)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Vendor-only test: any device under vendor 2997 or 095D counts, whatever its product ID or
    ''' driver state.
    ''' </summary>
    Public Shared Function IsSyriliaPresent() As Boolean
        Try
            Dim List As List(Of Device)
            List = Device.GetAllDevices()
            If List IsNot Nothing Then
                For Each item As Device In List
                    If item.PNPDeviceID.Contains("USB\VID_2997") Then
                        Return (True)
                    ElseIf item.PNPDeviceID.Contains("USB\VID_095D") Then
                        Return (True)
                    End If
                Next
            End If
            Return (False)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Maps a logical flash region to the address description for the flash chip the device
    ''' reports. FX3 register 2 gives the chip type: 0, 1 or 2 select the M25P40, M25P80 or W25Q16
    ''' tables of CommandBuilder. Returns Nothing with a message box for an unknown chip, an
    ''' unsupported region or a failed read.
    ''' </summary>
    Public Function GetDeviceSPILocation(ByVal Location As HIDCommand.SPILocationDesc) As HIDCommand.SPIEPROMLocation
        Try
            ' Starts at 0xFF, which matches none of the known chip codes, so a read that never
            ' fills it cannot pick a table by accident.
            Dim devicespi As Byte = &HFF
            Dim rep As Integer
            If CommandBuilder Is Nothing Then
                MsgBox("CommandBuilder is nothing!")
                Return Nothing
            End If

            ' Three outer attempts, each of which is itself a GetFX3Register with its own retries.
            rep = 3

            Dim err As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION

            While (rep > 0) AndAlso (err <> HIDCommand.ErrorCode.HID_NO_ERROR)
                err = GetFX3Register(2, devicespi)
                rep -= 1
            End While

            ' Only HID_ACK is accepted as success here, whatever the loop above stopped on.
            If err = HIDCommand.ErrorCode.HID_ACK Then
                ' Each chip offers a different set of regions. For example, chip code 1 with
                ' Location FX3 returns CommandBuilder.FX3FirmwareInM25P80, while EDIDHD exists
                ' only for code 1.
                If devicespi = 0 Then
                    If Location = HIDCommand.SPILocationDesc.EDID Then
                        Return CommandBuilder.EDIDInM25P40
                    ElseIf Location = HIDCommand.SPILocationDesc.FX3 Then
                        Return CommandBuilder.FX3FirmwareInM25P40
                    ElseIf Location = HIDCommand.SPILocationDesc.FPGA Then
                        Return CommandBuilder.FPGABitStreamInM25P40
                    Else
                        MsgBox("Invalid SPI location!")
                        Return Nothing
                    End If
                ElseIf devicespi = 1 Then
                    If Location = HIDCommand.SPILocationDesc.EDID Then
                        Return CommandBuilder.EDIDInM25P80
                    ElseIf Location = HIDCommand.SPILocationDesc.EDIDHD Then
                        Return CommandBuilder.EDIDHDInM25P80
                    ElseIf Location = HIDCommand.SPILocationDesc.FX3 Then
                        Return CommandBuilder.FX3FirmwareInM25P80
                    ElseIf Location = HIDCommand.SPILocationDesc.FPGA Then
                        Return CommandBuilder.FPGABitStreamInM25P80
                    Else
                        MsgBox("Invalid SPI location!")
                        Return Nothing
                    End If
                ElseIf devicespi = 2 Then
                    If Location = HIDCommand.SPILocationDesc.EDID Then
                        Return CommandBuilder.EDIDInW25Q16
                    ElseIf Location = HIDCommand.SPILocationDesc.FX3 Then
                        Return CommandBuilder.FX3FirmwareInW25Q16
                    ElseIf Location = HIDCommand.SPILocationDesc.FPGA Then
                        Return CommandBuilder.FPGABitStreamInW25Q16
                    ElseIf Location = HIDCommand.SPILocationDesc.FPGA2 Then
                        Return CommandBuilder.FPGA2BitStreamInW25Q16
                    Else
                        MsgBox("Invalid SPI location!")
                        Return Nothing
                    End If
                Else
                    MsgBox("Unsupported EEPROM")
                    Return Nothing
                End If
            Else
                MessageBoxHIDErrorCode(err, RequestType.Read)
                Return Nothing
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Erases every sector of a region, or only its first NumberOfSectorToErase sectors when that
    ''' is positive and smaller than the region. Progress is reported per sector, and the method
    ''' returns True when all sectors are done.
    ''' </summary>
    Public Function SPILocationErase(ByVal Device As HIDCommand.SPILocationDesc, Optional ByVal NumberOfSectorToErase As Integer = 0) As Boolean
        Try
            Dim LastSector As ULong = 0
            Dim SPILocation As HIDCommand.SPIEPROMLocation = GetDeviceSPILocation(Device)
            RaiseEvent OnTaskProgression(Me, 0)

            If SPILocation Is Nothing Then
                MsgBox("Unable to get SPI description from usb controller")
                SPILocationErase = False
                Return SPILocationErase
            End If

            LastSector = SPILocation.LastSector
            ' Sector count is inclusive. For example, FirstSector 8 and LastSector 15 give 8
            ' sectors.
            Dim NumberOfSector As Integer = CInt(SPILocation.LastSector - SPILocation.FirstSector + 1)

            ' Limiting only shortens the range. With 8 sectors and NumberOfSectorToErase 3,
            ' LastSector becomes 8 + 3 - 1 = 10; a value of 0 or one larger than the region erases
            ' everything.
            If NumberOfSectorToErase > 0 Then
                If NumberOfSector > NumberOfSectorToErase Then
                    NumberOfSector = NumberOfSectorToErase
                    LastSector = CULng(NumberOfSectorToErase + SPILocation.FirstSector - 1)
                End If
            End If

            Dim PercentCount = 0

            ' The loop variable is a Byte, so sector numbers are handled in the 0 to 255 range
            ' that EraseSPISector takes.
            For Sector As Byte = SPILocation.FirstSector To LastSector Step 1
                Dim err As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_BUSY


                ' HID_BUSY is retried after a short wait with no limit. Any other error shows a
                ' message box and returns False.
                While (err) <> HIDCommand.ErrorCode.HID_NO_ERROR
                    err = EraseSPISector(Sector)
                    If (err) <> HIDCommand.ErrorCode.HID_NO_ERROR AndAlso err <> HIDCommand.ErrorCode.HID_BUSY Then
                        MessageBoxHIDErrorCode(err)
                        SPILocationErase = False
                        Exit Function
                    ElseIf err = HIDCommand.ErrorCode.HID_BUSY Then
                        Utils.Time.Wait(10)
                    End If
                End While

                ' Fixed pause after each sector before the next erase command is sent.
                Utils.Time.Wait(3000)
                PercentCount += 1
                ' Percent of sectors done. With 3 sectors the events are 33, 67 and 100, followed
                ' by the final 100 below.
                RaiseEvent OnTaskProgression(Me, CByte(((PercentCount * 100) / NumberOfSector)))
                My.Application.DoEvents()
            Next

            RaiseEvent OnTaskProgression(Me, 100)
            My.Application.DoEvents()
            SPILocationErase = True
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Reads a whole region from flash in 59-byte chunks and writes it to a new file. The caller
    ''' supplies the SPIEPROMLocation, usually from GetDeviceSPILocation.
    ''' </summary>
    Public Function SPILocationSaveAs(ByVal SPILocation As HIDCommand.SPIEPROMLocation, ByVal Filename As String) As Boolean
        Try
            RaiseEvent OnTaskProgression(Me, 0)
            My.Application.DoEvents()

            If SPILocation Is Nothing Then
                MsgBox("Unable to get SPI description from FX3")
                SPILocationSaveAs = False
                Return SPILocationSaveAs
            End If

            ' FileMode.Create truncates an existing file. The writer is closed in the Finally
            ' block even when a read error returns early.
            Dim MyBinaryWrite As New System.IO.BinaryWriter(System.IO.File.Open(Filename, FileMode.Create), System.Text.Encoding.Default)
            Dim Value As Byte() = New Byte(58) {}
            Try
                ' Reading starts at FirstAddressActive. FPGA regions skip 256 bytes, the space
                ' where SPILocationProgramFromFile stores its length header, so the dump holds
                ' only the image data.
                Dim SPIAddress As ULong = SPILocation.FirstAddressActive
                Dim AddressOffset As ULong = 0

                If SPILocation.Dextination = HIDCommand.SPILocationDesc.FPGA Then
                    SPIAddress += 256
                End If

                Do
                    My.Application.DoEvents()
                    System.Threading.Thread.Sleep(1)

                    ' 59 bytes per request matches the Value buffer (indices 0 to 58). The last
                    ' chunk is shortened to what remains; for Size 130 the chunks are 59, 59 and
                    ' 12.
                    Dim MaxRead As Integer = 59

                    If AddressOffset + MaxRead > SPILocation.Size Then
                        MaxRead = CInt(SPILocation.Size - AddressOffset)
                    End If

                    ' MaxRead is 0 only when the region Size is 0 at the start. That writes an
                    ' empty file and returns True.
                    If MaxRead > 0 Then
                        Dim err As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                        While (err) <> HIDCommand.ErrorCode.HID_NO_ERROR
                            ' HID_BUSY repeats the read with no extra delay here, relying on the
                            ' wait inside ReadSPIEEPROM. Any other error aborts.
                            err = ReadSPIEEPROM(SPIAddress, CByte(MaxRead), Value)
                            If (err) <> HIDCommand.ErrorCode.HID_NO_ERROR AndAlso err <> HIDCommand.ErrorCode.HID_BUSY Then
                                MessageBoxHIDErrorCode(err)
                                SPILocationSaveAs = False
                                Exit Function
                            End If
                        End While

                        ' Only MaxRead bytes are written, so the unused tail of the 59-byte buffer
                        ' never reaches the file.
                        MyBinaryWrite.Write(Value, 0, MaxRead)
                        SPIAddress += MaxRead
                        AddressOffset += MaxRead
                    Else
                        RaiseEvent OnTaskProgression(Me, 100)
                        SPILocationSaveAs = True
                        Exit Function
                    End If

                    ' Percent of the region read. After the first 59 of 130 bytes this is 5900 /
                    ' 130, rounded to 45.
                    RaiseEvent OnTaskProgression(Me, CInt(((AddressOffset * 100) / SPILocation.Size)))
                    My.Application.DoEvents()
                Loop While AddressOffset < SPILocation.Size

                RaiseEvent OnTaskProgression(Me, 100)
                My.Application.DoEvents()

            Catch ex As Exception
                MsgBox(ex.ToString)
                SPILocationSaveAs = False
                Exit Function
            Finally
                MyBinaryWrite.Close()
            End Try
            SPILocationSaveAs = True

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Erases the EDID region and then programs it from EDIDFile. DeviceName only changes the
    ''' wording of the progress messages.
    ''' </summary>
    Public Function UploadEdidToEEPROM(ByVal EDIDFile As String, Optional ByVal DeviceName As String = "", Optional ByVal SpiLocation As HIDCommand.SPILocationDesc = HIDCommand.SPILocationDesc.EDID) As Boolean
        Try

            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " EDID...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing EDID...")
            End If

            ' Only the EDID location is erased here. Any other SpiLocation, such as EDIDHD, goes
            ' straight to programming without an erase by this method.
            If SpiLocation = HIDCommand.SPILocationDesc.EDID Then
                If Not SPILocationErase(SpiLocation) Then
                    Return False
                End If
            End If

            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " EDID...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming EDID...")
            End If

            ' Programming finds the region again through GetDeviceSPILocation, so the flash chip
            ' is queried a second time.
            If Me.SPILocationProgramFromFile(SpiLocation, EDIDFile) Then
                If DeviceName <> "" Then
                    RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " EDID Programmed!")
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "EDID Programmed!")
                End If

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Erases the whole FX3 firmware region and then programs it from the given file. It stops with
    ''' False as soon as either step fails.
    ''' </summary>
    Public Function UploadUSBControllerFirmwareToEEPROM(ByVal Firmware As String, Optional ByVal DeviceName As String = "") As Boolean
        Try
            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " USB Controller...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing USB Controller...")
            End If

            ' The full region is erased regardless of the file size, unlike the video processor
            ' path, which erases only the sectors the file needs.
            If Not SPILocationErase(HIDCommand.SPILocationDesc.FX3) Then
                Return False
            End If
            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " USB Controller...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming USB Controller...")
            End If

            If Me.SPILocationProgramFromFile(HIDCommand.SPILocationDesc.FX3, Firmware) Then
                If DeviceName <> "" Then
                    RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " USB Controller Programmed!")
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "USB Controller Programmed!")
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Stops the FPGA configuration, erases only as many sectors as the file needs, then programs
    ''' the file into FPGA or FPGA2. fpgaVersion 0 chooses FPGA and any other value chooses FPGA2.
    ''' </summary>
    Public Function UploadVideoProcessorToEEPROM(ByVal Firmware As String, Optional ByVal DeviceName As String = "", Optional ByVal fpgaVersion As Integer = 0) As Boolean
        Try
            Dim fi As New System.IO.FileInfo(Firmware)
            Dim FileLength As Long = fi.Length
            ' The sector count uses 65536-byte sectors and adds one for a partial sector. For
            ' example, 132072 bytes is 2 full sectors plus 1000 bytes, giving 3.
            Dim NumberOfSector As Integer = CInt(FileLength / 65536)
            If (FileLength Mod 65536) > 0 Then
                NumberOfSector += 1
            End If
            ' Sets bit 0 of FX3 register 4 before the erase. Its error code is ignored, so erasing
            ' proceeds even if that write failed.
            Me.StopFPGADownload()

            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " video processor...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing video processor...")
            End If

            ' The same fpgaVersion test must pick the same region for both erase and program, or
            ' the image would be written to unerased sectors.
            If fpgaVersion = 0 Then
                If Not Me.SPILocationErase(HIDCommand.SPILocationDesc.FPGA, NumberOfSector) Then
                    Return False
                End If
            Else
                If Not Me.SPILocationErase(HIDCommand.SPILocationDesc.FPGA2, NumberOfSector) Then
                    Return False
                End If
            End If

            If DeviceName <> "" Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " video processor...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming video processor...")
            End If

            If fpgaVersion = 0 Then
                If Me.SPILocationProgramFromFile(HIDCommand.SPILocationDesc.FPGA, Firmware) Then
                    If DeviceName <> "" Then
                        RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " video processor Programmed!")
                    Else
                        RaiseEvent OnSYRILIAActionReport(Me, "video processor Programmed!")
                    End If

                    Return True
                End If
            Else
                If Me.SPILocationProgramFromFile(HIDCommand.SPILocationDesc.FPGA2, Firmware) Then
                    If DeviceName <> "" Then
                        RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " video processor Programmed!")
                    Else
                        RaiseEvent OnSYRILIAActionReport(Me, "video processor Programmed!")
                    End If

                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Compares a file with flash contents in 59-byte chunks and shows the first differing address
    ''' and values. It returns False on any mismatch, read error or oversized file, and True when
    ''' every compared byte matches.
    ''' </summary>
    Public Function SPILocationVerifyFromFile(ByVal SPILocation As HIDCommand.SPIEPROMLocation, ByRef ProgressBar As ProgressBar, ByVal Filename As String) As Boolean
        Try
            ProgressBar.Value = 0
            My.Application.DoEvents()

            If SPILocation Is Nothing Then
                MsgBox("Unable to get SPI description from FX3")
                Return False
            End If

            If Not My.Computer.FileSystem.FileExists(Filename) Then
                MsgBox("Selected file does not exist!")
                Return False
            End If

            ' The reader is closed by the Finally block on every return below, including the early
            ' mismatch return.
            Dim MyBinaryRead As New System.IO.BinaryReader(System.IO.File.Open(Filename, FileMode.Open), System.Text.Encoding.Default)
            Dim ValueFromFile As Byte() = New Byte(58) {}
            Dim ValueFromEEPROM As Byte() = New Byte(58) {}

            Try
                Dim BinaryFile As New System.IO.FileInfo(Filename)
                Dim FileLength As Long = BinaryFile.Length
                ' The start address follows the same rule as SPILocationSaveAs: 256 bytes past
                ' FirstAddressActive for FPGA regions.
                Dim SPIAddress As ULong = SPILocation.FirstAddressActive
                Dim AddressOffset As ULong = 0

                If SPILocation.Dextination = HIDCommand.SPILocationDesc.FPGA Then
                    SPIAddress += 256
                End If

                ' A file longer than the region cannot be verified, so it is rejected before any
                ' device reads.
                If FileLength > SPILocation.Size Then
                    MsgBox("The binary file is too big compare to SPI location!")
                    Return False
                End If

                Do
                    My.Application.DoEvents()
                    System.Threading.Thread.Sleep(1)

                    Dim BytesRead As Integer = 0

                    ' Flash is read for exactly BytesRead bytes, so a short final chunk is
                    ' compared only over its real length.
                    BytesRead = MyBinaryRead.Read(ValueFromFile, 0, 59)

                    If BytesRead > 0 Then
                        Dim err As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID

                        While (err) <> HIDCommand.ErrorCode.HID_NO_ERROR
                            ' Same retry rule as the save routine: HID_BUSY repeats and other
                            ' errors fail the verify.
                            err = ReadSPIEEPROM(SPIAddress, CByte(BytesRead), ValueFromEEPROM)

                            If (err) <> HIDCommand.ErrorCode.HID_NO_ERROR AndAlso err <> HIDCommand.ErrorCode.HID_BUSY Then
                                MessageBoxHIDErrorCode(err)
                                Return False
                            End If
                        End While

                        For Index As Integer = 0 To BytesRead - 1
                            If ValueFromEEPROM(Index) <> ValueFromFile(Index) Then
                                ' Example message: a mismatch at index 3 of a chunk starting at
                                ' 0x010100 reports address 0x010103 with both byte values in
                                ' two-digit hex.
                                MsgBox(String.Format("Error at Address 0x{0:X6}: Data from EEPROM 0x{1:X2} != Data from File 0x{2:X2}", CULng(SPIAddress + Index), ValueFromEEPROM(Index), ValueFromFile(Index)))
                                Return False
                            End If
                        Next

                        SPIAddress += BytesRead
                        AddressOffset += BytesRead
                    End If

                    ' Percent of the file checked, not of the region. A 118-byte file shows 50
                    ' after the first 59-byte chunk.
                    ProgressBar.Value = CInt(((AddressOffset * 100) / FileLength))
                    My.Application.DoEvents()
                Loop While (MyBinaryRead.PeekChar <> -1) AndAlso (AddressOffset < SPILocation.Size)

                ProgressBar.Value = 100
                My.Application.DoEvents()

            Catch ex As Exception
                MsgBox(ex.ToString)
                Return False
            Finally
                MyBinaryRead.Close()
            End Try
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Writes a file into the chosen flash region in 56-byte packets and returns True when all
    ''' bytes are written. For FPGA regions a 56-byte header block holding the file length and a
    ''' checksum byte goes first at FirstAddressActive, and the image starts 256 bytes later. The
    ''' region must already be erased by the caller.
    ''' </summary>
    Public Function SPILocationProgramFromFile(ByVal Device As HIDCommand.SPILocationDesc, ByVal Filename As String) As Boolean
        Try
            RaiseEvent OnTaskProgression(Me, 0)
            Dim SPILocation As HIDCommand.SPIEPROMLocation = GetDeviceSPILocation(Device)
            If SPILocation Is Nothing Then
                MsgBox("Unable to get EEPROM description from SYRILIA DONGLE")
                SPILocationProgramFromFile = False
                Return SPILocationProgramFromFile
            End If

            If Not My.Computer.FileSystem.FileExists(Filename) Then
                MsgBox("Selected file does not exist!")
                SPILocationProgramFromFile = False
                Return SPILocationProgramFromFile
            End If

            ' FileLength feeds both the size check and the FPGA header, and it is the divisor for
            ' progress.
            Dim BinaryFile As New System.IO.FileInfo(Filename)
            Dim FileLength As Long = BinaryFile.Length
            Dim MyBinaryRead As New System.IO.BinaryReader(System.IO.File.Open(Filename, FileMode.Open), System.Text.Encoding.Default)
            ' 56-byte packet buffer. It first carries the FPGA header and is then reused for file
            ' data.
            Dim Value As Byte() = New Byte(56 - 1) {}
            Dim CheckSum As ULong = 0

            ' Files larger than the region are refused before anything is written. The reader is
            ' closed explicitly because this exit is outside the Try/Finally below.
            If FileLength > SPILocation.Size Then
                MsgBox("The image file is too big to fit in SPI EEPROM!")
                MyBinaryRead.Close()
                SPILocationProgramFromFile = False
                Return SPILocationProgramFromFile
            End If

            Dim SPIAddress As ULong = SPILocation.FirstAddressActive

            ' Only FPGA regions get the header; EDID, FX3 and FPGA2 data starts right at
            ' FirstAddressActive.
            If SPILocation.Dextination = HIDCommand.SPILocationDesc.FPGA Then

                ' Length stored little-endian in bytes 0 to 3. For 132072 (0x000203E8) the bytes
                ' are E8, 03, 02, 00.
                Value(0) = CByte(FileLength And &HFF)
                Value(1) = CByte((FileLength And &HFF00) >> 8)
                Value(2) = CByte((FileLength And &HFF0000) >> 16)
                Value(3) = CByte((FileLength And &HFF000000) >> 24)

                For Index As Integer = 0 To 3
                    CheckSum += Value(Index)
                Next

                ' The checksum makes the five header bytes sum to 0 modulo 256. For the example,
                ' E8+03+02+00 = 237, and (256 - 237) Mod 256 = 19 (0x13); a length whose bytes sum
                ' to a multiple of 256 gives 0.
                CheckSum = CType((CheckSum Mod 256), ULong)
                CheckSum = CType(((256 - CheckSum) Mod 256), ULong)
                ' The whole 56-byte array is sent, so bytes 5 to 55 of the header block are
                ' written as zeros.
                Value(4) = CType(CheckSum, Byte)
                Dim err As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID

                While (err) <> HIDCommand.ErrorCode.HID_NO_ERROR
                    err = WriteSPIEEPROM(SPIAddress, Value)

                    If (err) <> HIDCommand.ErrorCode.HID_NO_ERROR AndAlso err <> HIDCommand.ErrorCode.HID_BUSY Then
                        MessageBoxHIDErrorCode(err)
                        MyBinaryRead.Close()
                        Return False
                    ElseIf err = HIDCommand.ErrorCode.HID_BUSY Then
                        Utils.Time.Wait(10)
                    End If
                End While

                ' Image data starts 256 bytes after the header. SPILocationSaveAs and
                ' SPILocationVerifyFromFile apply the same offset when reading back.
                SPIAddress += 256
            End If

            Try
                Dim AddressOffset As ULong = 0
                Dim BytesRead As Integer
                Do
                    My.Application.DoEvents()
                    System.Threading.Thread.Sleep(1)
                    ' BinaryReader.Read fills up to 56 bytes from the file into the start of
                    ' Value.
                    BytesRead = MyBinaryRead.Read(Value, 0, 56)

                    If BytesRead > 0 Then
                        If (Value Is Nothing = False) AndAlso (Value.Length > 0) Then
                            ' A short last read shrinks the array so WriteSPIEEPROM sends only
                            ' real file bytes. A 130-byte file is written as 56, 56 and 18 bytes.
                            If BytesRead <> Value.Length Then
                                ReDim Preserve Value(BytesRead - 1)
                            End If
                            Dim err As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID

                            ' HID_BUSY waits and retries without limit. Any other error shows a
                            ' message and returns False, and the Finally block closes the reader.
                            While (err) <> HIDCommand.ErrorCode.HID_NO_ERROR
                                err = WriteSPIEEPROM(SPIAddress, Value)

                                If (err) <> HIDCommand.ErrorCode.HID_NO_ERROR AndAlso err <> HIDCommand.ErrorCode.HID_BUSY Then
                                    MessageBoxHIDErrorCode(err)
                                    Return False
                                ElseIf err = HIDCommand.ErrorCode.HID_BUSY Then
                                    Utils.Time.Wait(10)
                                End If
                            End While

                            SPIAddress += BytesRead
                            AddressOffset += BytesRead

                        End If
                    End If
                    ' Percent of the file written. For the 130-byte example the events read 43, 86
                    ' and 100.
                    RaiseEvent OnTaskProgression(Me, CInt(((AddressOffset * 100) / FileLength)))
                    My.Application.DoEvents()
                Loop While (MyBinaryRead.PeekChar <> -1) AndAlso (AddressOffset < SPILocation.Size)

                RaiseEvent OnTaskProgression(Me, 100)
                My.Application.DoEvents()

            Catch ex As Exception
                MsgBox(ex.ToString)
                Return False
            Finally
                MyBinaryRead.Close()
            End Try
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Shows one message box for a device or application error code. Most texts are appended to the
    ''' "USB3 device return: " prefix, but no-response, PC exception and unknown codes replace it.
    ''' </summary>
    Private Sub MessageBoxHIDErrorCode(ByVal code As HIDCommand.ErrorCode, Optional ByVal AccessType As SYRILIA_2_USB3.RequestType = SYRILIA_2_USB3.RequestType.Unspecified)
        Dim msg As String = "USB3 device return: "
        Select Case code
            Case HIDCommand.ErrorCode.HID_ACK
                msg += "Acknoledge."
            Case HIDCommand.ErrorCode.HID_BAD_ADDR
                msg += "Bad Address"
            Case HIDCommand.ErrorCode.HID_BAD_CMD_NUM
                msg += "Invalid commnad number"
            Case HIDCommand.ErrorCode.HID_BAD_LENGTH
                msg += "Invalid Primitive Length"
            Case HIDCommand.ErrorCode.HID_BUSY
                msg += "Busy"
            ' These branches assign instead of appending, because the text describes the
            ' application or the link rather than a device reply.
            Case HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                msg = "No response receive from HID device or answer is invalid!"
            Case HIDCommand.ErrorCode.HID_PC_EXCEPTION
                msg = "Application has encounter an unknown error"
            Case HIDCommand.ErrorCode.HID_TOO_BAD
                msg += "Too Bad"
            Case HIDCommand.ErrorCode.HID_BAD_DATA_LENGTH
                msg += "Bad Data request Length!"
            Case HIDCommand.ErrorCode.HID_SPI_FAIL
                msg += "SPI communication has failed!"
            Case HIDCommand.ErrorCode.HID_I2C_NO_ANSWER
                msg += "No answer received from target I2C device!"
            Case HIDCommand.ErrorCode.HID_I2C_COMM_FAILED
                msg += "I2C communication has failed!"
            Case HIDCommand.ErrorCode.HID_NOT_SUPPORTED
                msg += "This feature is currently not supported!"
            Case HIDCommand.ErrorCode.HID_REG_ACCES_NOT_SUPPORTED
                If AccessType = RequestType.Read Then
                    msg += "This register cannot be read!"
                ElseIf AccessType = RequestType.Write Then
                    msg += "This register cannot be written."
                Else
                    msg += "This request access type is not supported."
                End If
            Case HIDCommand.ErrorCode.HID_FPGA_NOT_CONFIGURED
                msg += "The FPGA does not appear to be configured!"
            Case Else
                msg = "Application has encounter an unknown error"
        End Select

        MsgBox(msg)
    End Sub

#Region "FX3"
    ''' <summary>
    ''' Reads one FX3 register byte. Each attempt is a full ExchangeReport. The loop stops on
    ''' HID_ACK or after NUBEROFRETRY attempts and returns the last code, so callers must test for
    ''' HID_ACK before using RegisterValue.
    ''' </summary>
    Public Function GetFX3Register(ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        Try
            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Command As Byte() = CommandBuilder.BuildGetFX3Register(Register)
            Dim Answer As Byte() = Nothing

            ' Reads stop on HID_ACK, while the write helpers below stop on HID_NO_ERROR.
            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_ACK
                If ExchangeReport(Command, Answer) Then
                    Dim Data As Byte() = Nothing
                    ret = CommandBuilder.ParseDeviceAnswer(Answer, Data)
                    If ret = HIDCommand.ErrorCode.HID_ACK Then
                        ' RegisterValue is the first payload byte and is left untouched when no
                        ' HID_ACK arrives.
                        RegisterValue = Data(0)
                    End If
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                ' The pause follows every attempt that did not return HID_NO_ERROR, including the
                ' final one, so a failing call ends with one extra wait.
                If ret <> HIDCommand.ErrorCode.HID_NO_ERROR Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Writes one FX3 register byte with the same retry structure, stopping once the parsed answer
    ''' is HID_NO_ERROR.
    ''' </summary>
    Public Function SetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        Try
            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Command As Byte() = CommandBuilder.BuildSetFX3Register(Register, Value)
            Dim Answer As Byte() = Nothing

            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_NO_ERROR
                If ExchangeReport(Command, Answer) Then
                    ret = CommandBuilder.ParseDeviceAnswer(Answer)
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads one byte from a register of an I2C peripheral through the FX3. I2CAddress is the 8-bit
    ''' form returned by GetHMDIRxMapAddress. It retries like GetFX3Register.
    ''' </summary>
    Public Function GetFX3I2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        Try

            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Command As Byte() = CommandBuilder.BuildGetI2CRegister(I2CAddress, Register)
            Dim Answer As Byte() = Nothing

            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_ACK
                If ExchangeReport(Command, Answer) Then
                    Dim Data As Byte() = Nothing
                    ret = CommandBuilder.ParseDeviceAnswer(Answer, Data)
                    If ret = HIDCommand.ErrorCode.HID_ACK Then
                        RegisterValue = Data(0)
                    End If
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                If ret <> HIDCommand.ErrorCode.HID_NO_ERROR Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function
    ''' <summary>
    ''' Writes one byte to an I2C peripheral register through the FX3, with the retries of
    ''' SetFX3Register.
    ''' </summary>
    Public Function SetFX3I2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        Try
            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Command As Byte() = CommandBuilder.BuildSetI2CRegister(I2CAddress, Register, Value)
            Dim Answer As Byte() = Nothing

            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_NO_ERROR
                If ExchangeReport(Command, Answer) Then
                    ret = CommandBuilder.ParseDeviceAnswer(Answer)
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads Len bytes of SPI flash starting at Address into Data, as filled by ParseDeviceAnswer.
    ''' Len is a Byte, so one call returns at most 255 bytes; the file routines use 59.
    ''' </summary>
    Public Function ReadSPIEEPROM(ByVal Address As ULong, ByVal Len As Byte, ByRef Data As Byte()) As HIDCommand.ErrorCode
        Try
            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Command As Byte() = CommandBuilder.BuildReadSPIEEPROMFX3(Address, Len)
            Dim Answer As Byte() = Nothing

            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_NO_ERROR
                If ExchangeReport(Command, Answer) Then
                    ret = CommandBuilder.ParseDeviceAnswer(Answer, Data)
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Writes Data to SPI flash at Address. The reply payload is parsed only for its error code.
    ''' The target bytes must have been erased beforehand.
    ''' </summary>
    Public Function WriteSPIEEPROM(ByVal Address As ULong, ByVal Data As Byte()) As HIDCommand.ErrorCode
        Try
            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Command As Byte() = CommandBuilder.BuildWriteSPIEEPROMFX3(Address, Data)
            Dim Answer As Byte() = Nothing

            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_NO_ERROR
                If ExchangeReport(Command, Answer) Then
                    Dim DataRead As Byte() = Nothing
                    ret = CommandBuilder.ParseDeviceAnswer(Answer, DataRead)
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                If ret <> HIDCommand.ErrorCode.HID_NO_ERROR Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Erases one flash sector chosen by sector index, not by byte address, retrying like the other
    ''' helpers. SPILocationErase drives it across a region.
    ''' </summary>
    Public Function EraseSPISector(ByVal Sector As Byte) As HIDCommand.ErrorCode
        Try
            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Command As Byte() = CommandBuilder.BuildEraseEEPROMSectorSPIFX3(Sector)
            Dim Answer As Byte() = Nothing

            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_NO_ERROR
                If ExchangeReport(Command, Answer) Then
                    Dim DataRead As Byte() = Nothing
                    ret = CommandBuilder.ParseDeviceAnswer(Answer, DataRead)
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                If ret <> HIDCommand.ErrorCode.HID_NO_ERROR Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

#End Region

#Region "FPGA"
    ''' <summary>
    ''' Writes one FPGA register. Control and Register are passed to BuildWriteFPGA, and the single
    ''' value is wrapped in a one-element array because the builder takes a byte array.
    ''' </summary>
    Public Function SetFPGARegister(ByVal Control As Byte, ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        Try
            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Values As Byte() = {Value}
            Dim Command As Byte() = CommandBuilder.BuildWriteFPGA(Control, Register, Values)
            Dim Answer As Byte() = Nothing

            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_NO_ERROR
                If ExchangeReport(Command, Answer) Then
                    ret = CommandBuilder.ParseDeviceAnswer(Answer)
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads one FPGA register byte (length 1) with the retries of GetFX3Register, and returns the
    ''' last error code.
    ''' </summary>
    Public Function GetFPGARegister(ByVal Control As Byte, ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        Try
            Dim retry As Integer = NUBEROFRETRY
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            Dim Command As Byte() = CommandBuilder.BuildReadFPGA(Control, Register, 1)
            Dim Answer As Byte() = Nothing

            While retry > 0 AndAlso ret <> HIDCommand.ErrorCode.HID_ACK
                If ExchangeReport(Command, Answer) Then
                    Dim Data As Byte() = Nothing
                    ret = CommandBuilder.ParseDeviceAnswer(Answer, Data)
                    If ret = HIDCommand.ErrorCode.HID_ACK Then
                        RegisterValue = Data(0)
                    End If
                Else
                    ret = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                End If
                If ret <> HIDCommand.ErrorCode.HID_NO_ERROR Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return ret
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Builds a 16-bit line-rate count from FPGA control 3, register 1 (low byte) and register 2
    ''' (high byte). Returns False with LineRate 0 if the high-byte read fails.
    ''' </summary>
    Public Function GetLineRate(ByRef LineRate As UInt16) As Boolean
        Try

            Dim LineRateValue As Byte
            Dim ret As HIDCommand.ErrorCode
            Dim reg As Byte = 3
            Dim addr As Byte = 1

            ' Low byte first. If this read fails, LineRate is left as the caller passed it.
            ret = GetFPGARegister(reg, addr, LineRateValue)

            If ret = HIDCommand.ErrorCode.HID_ACK Then
                LineRate = LineRateValue
            Else
                Return False
            End If

            addr = 2
            ret = GetFPGARegister(reg, addr, LineRateValue)

            If ret = HIDCommand.ErrorCode.HID_ACK Then
                ' Example: low 0x40 and high 0x06 give 0x0640 = 1600.
                LineRate = LineRate + (CUShort(LineRateValue) << 8)
            Else
                LineRate = 0
                Return False
            End If



            Return True
        Catch ex As Exception
            LineRate = 0
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when FPGA control 3, register 3 reads back exactly 0xAB with HID_NO_ERROR. Read
    ''' failures and exceptions give False.
    ''' </summary>
    Public Function IsVideoProcessorLoaded() As Boolean
        Try
            Dim value As Byte = 0
            Dim ret As HIDCommand.ErrorCode = GetFPGARegister(3, 3, value)
            If ret = HIDCommand.ErrorCode.HID_NO_ERROR AndAlso value = &HAB Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes 1 to FX3 register 0xFF and then calls Utils.Time.Wait(2000). The write's error code
    ''' is not checked, so True only means no exception was thrown.
    ''' </summary>
    Public Function ResetDevice() As Boolean
        Try
            SetFX3Register(&HFF, 1)
            Utils.Time.Wait(2000)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses an exact, case-sensitive comparison with the paths from ListSYRILIADevice.
    ''' </summary>
    Public Function IsDevicePresent(ByVal DevicePath As String) As Boolean
        Try

            ' A fresh scan runs on every call, so the answer reflects the devices present now
            ' rather than the session opened by FindTheHid.
            Dim List As String() = ListSYRILIADevice(False)
            If (List IsNot Nothing) AndAlso (List.Length > 0) Then
                For Each Device As String In List
                    If DevicePath = Device Then
                        Return True
                    End If
                Next
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the scan returns at least one non-empty path. No session is opened or changed.
    ''' </summary>
    Public Function IsDevicePresent() As Boolean
        Try

            Dim List As String() = ListSYRILIADevice(False)
            If (List IsNot Nothing) AndAlso (List.Length > 0) Then
                For Each Device As String In List
                    If (Device IsNot Nothing) AndAlso (Device.Length > 0) Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Derives a frame rate from the FPGA line rate: frequency = 1 / (lineRate x 1e-8), which
    ''' HIDCommand.GetFrameRate turns into a rate for the given format. A result of 0 is reported as
    ''' failure.
    ''' </summary>
    Public Function GetFrameRateSPI(ByVal format As HIDCommand.VideoFormat, ByRef frameRate As UInt16) As Boolean
        Try
            frameRate = 0
            Dim lineRate As UInt16 = 0
            If Not GetLineRate(lineRate) Then
                Return False
            End If
            Dim frequency As Double
            ' Example: lineRate 1600 gives 1 / 1.6e-5 = 62500. A lineRate of 0 makes the division
            ' infinite, and the following ULong conversion throws into the catch, which returns
            ' False.
            frequency = 1 / (lineRate * 1.0E-08)

            frameRate = CUShort(HIDCommand.GetFrameRate(format, CULng(frequency)))
            If frameRate > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Frame rate read straight from the FX3: register 9 is the high byte and register 10 the low
    ''' byte. Both must return HID_ACK.
    ''' </summary>
    Public Function GetFrameRateFX3(ByRef frameRate As UInt16) As Boolean
        Try
            frameRate = 0
            Dim value As Byte
            Dim ret As HIDCommand.ErrorCode = GetFX3Register(9, value) 'get high byte
            If ret = HIDCommand.ErrorCode.HID_ACK Then
                ' Example: 0x00 then 0x3C gives 60. After a failed high-byte read, frameRate stays
                ' 0.
                frameRate = CUShort(value) << 8
            Else
                Return False
            End If

            ret = GetFX3Register(10, value)   'get low byte
            If ret = HIDCommand.ErrorCode.HID_ACK Then
                frameRate = frameRate + value
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills VideoInput from FX3 registers: 5/6 hold active pixels (high/low), 7/8 active lines
    ''' (high/low), and bit 0 of register 11 the lock flag. The first failing read returns its code
    ''' and leaves the later fields at 0.
    ''' </summary>
    Public Function GetVideoInputFX3(ByRef VideoInput As HIDCommand.VideoFormat) As HIDCommand.ErrorCode
        Try
            VideoInput.ActiveLinesF0 = 0
            VideoInput.ActivesPixel = 0
            VideoInput.Locked = 0

            Dim value As Byte
            Dim ret As HIDCommand.ErrorCode = GetFX3Register(5, value)
            If ret = HIDCommand.ErrorCode.HID_ACK Then
                ' Example: registers 5 and 6 reading 0x07 and 0x80 give 0x0780 = 1920 pixels; 0x04
                ' and 0x38 in registers 7 and 8 give 1080 lines.
                VideoInput.ActivesPixel = CUShort(value) << 8
            Else
                Return ret
            End If
            ret = GetFX3Register(6, value)
            If ret = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActivesPixel = VideoInput.ActivesPixel + value
            Else
                Return ret
            End If

            ret = GetFX3Register(7, value)
            If ret = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActiveLinesF0 = CUShort(value) << 8
            Else
                Return ret
            End If
            ret = GetFX3Register(8, value)
            If ret = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActiveLinesF0 = VideoInput.ActiveLinesF0 + value
            Else
                Return ret
            End If

            ' Only bit 0 decides the lock, so a value of 0x02 still reports unlocked.
            ret = GetFX3Register(11, value)
            If ret = HIDCommand.ErrorCode.HID_ACK Then
                If (value And 1) Then
                    VideoInput.Locked = 1
                Else
                    VideoInput.Locked = 0
                End If
            Else
                Return ret
            End If
            Return ret
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Reads the same fields from the HDMI map of the receiver over I2C. Register 7 gives the lock
    ''' bits and the top five bits of the pixel count, register 8 its low byte, and registers 9/10
    ''' the line count.
    ''' </summary>
    Public Function GetVideoInputI2C(ByRef VideoInput As HIDCommand.VideoFormat) As HIDCommand.ErrorCode
        Try
            VideoInput.ActiveLinesF0 = 0
            VideoInput.ActivesPixel = 0
            VideoInput.Locked = 0

            Dim value As Byte
            ' The HDMI map's address comes from GetHMDIRxMapAddress, so both methods must agree on
            ' the mapping.
            Dim I2CAddress As Byte = GetHMDIRxMapAddress(HIDCommand.HDMIRxMap.HDMI)
            Dim ret As HIDCommand.ErrorCode = GetFX3I2CRegister(I2CAddress, 7, value)
            If ret = HIDCommand.ErrorCode.HID_ACK Then
                ' Any of the bits in 0xA0 counts as locked. With neither set, the method returns
                ' HID_ACK with all fields 0 and reads nothing more.
                If (value And &HA0) Then
                    VideoInput.Locked = 1
                Else
                    VideoInput.Locked = 0
                    Return HIDCommand.ErrorCode.HID_ACK
                End If

                ' Only the low five bits form the high part. Register 7 = 0xA7 with register 8 =
                ' 0x80 gives (0x07 << 8) + 0x80 = 1920 pixels.
                VideoInput.ActivesPixel = CUShort(value And &H1F) << 8
                ret = GetFX3I2CRegister(I2CAddress, 8, value)
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Return ret
                End If
                VideoInput.ActivesPixel = VideoInput.ActivesPixel + value

                ret = GetFX3I2CRegister(I2CAddress, 9, value)
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Return ret
                End If
                VideoInput.ActiveLinesF0 = CUShort(value And &H1F) << 8
                ret = GetFX3I2CRegister(I2CAddress, 10, value)
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Return ret
                End If
                VideoInput.ActiveLinesF0 = VideoInput.ActiveLinesF0 + value

                ' Registers 11 and 12 are read, but their values are not stored; only their error
                ' codes decide the result.
                ret = GetFX3I2CRegister(I2CAddress, 11, value)
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Return ret
                End If
                ret = GetFX3I2CRegister(I2CAddress, 12, value)
                If ret <> HIDCommand.ErrorCode.HID_ACK Then
                    Return ret
                End If
                Return ret


            Else
                Return ret
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Reads the USB controller version as two bytes: register 0 is Major and register 1 is Minor.
    ''' Both start at 0, so failures leave 0.0.
    ''' </summary>
    Public Function GetUSB3ControllerVersion(ByRef version As SYRILIA_2_USB3.version) As HIDCommand.ErrorCode
        Try
            version.Major = 0
            version.Minor = 0
            Dim ret As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            ret = GetFX3Register(0, version.Major)

            If ret = HIDCommand.ErrorCode.HID_ACK Then
                ' Minor is read only after Major succeeded, and the returned code is from the last
                ' read made.
                ret = GetFX3Register(1, version.Minor)
            End If

            Return ret
        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " & ex.Message)
        End Try
        Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
    End Function

    ''' <summary>
    ''' Reads the video processor version from FX3 register 3: the high nibble is Major and the low
    ''' nibble is Minor, so 0x23 gives 2.3.
    ''' </summary>
    Public Function GetVideoProcessorVersion(ByRef version As SYRILIA_2_USB3.version) As HIDCommand.ErrorCode
        Try
            Dim value As Byte = 0
            version.Major = 0
            version.Minor = 0

            Dim ret As HIDCommand.ErrorCode = GetFX3Register(3, value)

            ' 0xFF is not decoded and leaves the version at 0.0, while the HID_ACK code is still
            ' returned.
            If ret = HIDCommand.ErrorCode.HID_ACK AndAlso value <> &HFF Then
                version.Major = (value And &HF0) >> 4
                version.Minor = value And &HF
            End If

            Return ret
        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " & ex.Message)
        End Try
        Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
    End Function

    ''' <summary>
    ''' isOK is True only when FPGA control 3, register 4 reads with HID_NO_ERROR and its bit 0 is
    ''' set. The error code is returned either way.
    ''' </summary>
    Public Function IsVideoProcessorOK(ByRef isOK As Boolean) As HIDCommand.ErrorCode
        Try
            Dim Control As Byte = 3
            Dim Register As Byte = 4 ' status register
            Dim value As Byte = 0
            Dim ret As HIDCommand.ErrorCode
            isOK = False
            ret = GetFPGARegister(Control, Register, value)
            If ret = HIDCommand.ErrorCode.HID_NO_ERROR Then
                If (value And &H1) Then
                    isOK = True
                End If
            End If
            Return ret
        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " & ex.Message)
        End Try
        Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
    End Function

    ''' <summary>
    ''' version receives FX3 register 0x0C and is left unchanged unless that read returns HID_ACK.
    ''' </summary>
    Public Function GetEDIDVersion(ByRef version As Byte) As HIDCommand.ErrorCode
        Try
            Dim value As Byte = 0
            Dim ControlFX As Byte = 0
            Dim ret As HIDCommand.ErrorCode

            ret = GetFX3Register(0, ControlFX)

            ' ret is overwritten here, so only this read's error code is returned.
            ret = GetFX3Register(&HC, value)

            If ret = HIDCommand.ErrorCode.HID_ACK Then
                version = value
            End If

            Return ret
        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " & ex.Message)
        End Try
        Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
    End Function


#End Region

#Region "USB Communication"
    ''' <summary>
    ''' Wraps a command into one output report and writes it through fileStreamdevicedata. Byte 0 is
    ''' the report ID 0 and the command follows, with the rest zero. Returns True once Write
    ''' completes without an exception.
    ''' </summary>
    Private Function SendReports(ByVal ReportByte() As Byte) As Boolean
        Dim objectLengthByte As Integer
        Dim outputReportData() As Byte = Nothing
        Try
            Dim bytesWritten As Boolean = False

            If (ReportByte Is Nothing) OrElse (ReportByte.Length < 1) Then
                Return False
            End If

            If (hidHandle.IsInvalid = False) Then
                ' Report length comes from the capabilities read at discovery. A device without
                ' output reports cannot be written to.
                If MyHid.Capabilities.OutputReportByteLength > 0 Then
                    Array.Resize(outputReportData, MyHid.Capabilities.OutputReportByteLength)
                    ' Report ID 0, with the payload starting at index 1. The device side sees only
                    ' the bytes after the ID.
                    outputReportData(0) = 0
                    objectLengthByte = outputReportData.Length - 1
                    ' Example: with a 65-byte report, a 10-byte command fills bytes 1 to 10 and
                    ' leaves the rest zero, while a 70-byte command is cut to its first 64 bytes.
                    If ReportByte.Length < objectLengthByte Then
                        objectLengthByte = ReportByte.Length
                    End If
                    Array.Copy(ReportByte, 0, outputReportData, 1, objectLengthByte)

                    ' A write exception becomes a False result instead of propagating, so
                    ' ExchangeReport can retry.
                    If Me.fileStreamdevicedata IsNot Nothing AndAlso Me.fileStreamdevicedata.CanWrite Then
                        Try
                            Me.fileStreamdevicedata.Write(outputReportData, 0, outputReportData.Length)
                            bytesWritten = True
                        Catch ex As Exception
                            bytesWritten = False
                        End Try
                    Else
                        ' A missing or read-only stream ends the session: the handle is closed,
                        ' OnDeviceDisconnected is raised and myDeviceDetected is cleared.
                        CloseCommunications()
                        RaiseEvent OnDebugReport(Me, "The attempt to read an Input report has failed.")
                    End If
                    If (bytesWritten = True) Then
                        RaiseEvent OnDebugReport(Me, "An Output report has been written.")
                        RaiseEvent OnTxReport(Me, outputReportData)
                        Return True

                    End If
                    RaiseEvent OnDebugReport(Me, "The attempt to write an Output report failed.")
                Else
                    RaiseEvent OnDebugReport(Me, "The HID doesn't have an Output report.")
                End If
            Else
                RaiseEvent OnDebugReport(Me, "Invalid handle. The device is probably a system mouse or keyboard.")
                RaiseEvent OnDebugReport(Me, "No attempt to write an Output report or read an Input report was made.")
            End If
            Return False

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Makes sure a device is open, then reads one reply report. If no device is marked detected,
    ''' it first runs a full FindTheHid discovery, which reopens the handle and stream.
    ''' </summary>
    Private Function ReadFromDevice(ByRef Answer As Byte()) As Boolean
        DebugWriteLine("")
        DebugWriteLine("***** HID Test Report *****")
        DebugWriteLine(Today & ": " & TimeOfDay)
        Answer = Nothing
        Try
            ' This is the only place a lost session is reopened automatically, and it runs inside
            ' ExchangeReport only after SendReports succeeded.
            If Not myDeviceDetected Then
                myDeviceDetected = FindTheHid(False)
            End If

            If myDeviceDetected Then
                ReadFromDevice = ReceivedReports(Answer)
            Else
                ReadFromDevice = False
            End If

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Reads one input report with a control transfer on hidHandle, not through
    ''' fileStreamdevicedata, and returns its payload without the report-ID byte.
    ''' </summary>
    Private Function ReceivedReports(ByRef Answer As Byte()) As Boolean


        Dim objectLengthByte As Integer
        Dim inputReportData() As Byte = Nothing

        Dim bytesRead As Boolean


        Try
            bytesRead = False
            Answer = Nothing
            If hidHandle.IsInvalid = False Then
                bytesRead = False
                If MyHid.Capabilities.InputReportByteLength > 0 Then


                    Array.Resize(inputReportData, MyHid.Capabilities.InputReportByteLength)

                    ' The buffer length is the capability's input report length, report ID
                    ' included.
                    bytesRead = MyHid.GetInputReportViaControlTransfer(hidHandle, inputReportData)
                    If (bytesRead = True) Then
                        RaiseEvent OnRxReport(Me, inputReportData)
                        ' Answer drops byte 0. A 65-byte report yields a 64-byte Answer holding
                        ' bytes 1 to 64, while OnRxReport above received all 65.
                        objectLengthByte = inputReportData.Length - 1
                        ReDim Answer(objectLengthByte - 1)
                        Array.Copy(inputReportData, 1, Answer, 0, objectLengthByte)
                        Return True
                    End If
                    RaiseEvent OnDebugReport(Me, "The attempt to read an Input report has failed.")
                Else
                    RaiseEvent OnDebugReport(Me, "No attempt to read an Input report was made.")
                    RaiseEvent OnDebugReport(Me, "The HID doesn't have an Input report.")
                End If

            Else
                RaiseEvent OnDebugReport(Me, "Invalid handle. The device is probably a system mouse or keyboard.")
                RaiseEvent OnDebugReport(Me, "No attempt to write an Output report or read an Input report was made.")
            End If
            ReceivedReports = False
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' One command/reply round trip. It sends the report and, if that worked, reads the reply, and
    ''' repeats up to NUBEROFRETRY times with a wait after each failure. Exceptions show a message
    ''' box and give False.
    ''' </summary>
    Private Function ExchangeReport(ByVal Command As Byte(), ByRef Answer As Byte()) As Boolean
        Try

            Dim retry As Integer = NUBEROFRETRY
            Dim resp As Boolean = False

            ' A failed send skips the read for that attempt. An attempt only counts as successful
            ' when a reply was read, whatever the reply says; the caller parses it.
            While retry > 0 AndAlso resp = False
                If SendReports(Command) Then
                    resp = ReadFromDevice(Answer)
                End If
                If resp = False Then
                    Utils.Time.Wait(TIME_BETWEEN_RETRY)
                End If
                retry -= 1
            End While
            Return resp
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ends the session, then stops the device notifications registered during discovery.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            CloseCommunications()
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as CloseConnection, in the same order: close the stream and handle, then drop the
    ''' notification registration.
    ''' </summary>
    Public Sub Shutdown()
        Try
            CloseCommunications()
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Only raises a debug report when MyHid says the system is older than Windows XP. Nothing is
    ''' configured here.
    ''' </summary>
    Private Sub InitializeDisplay()
        Try
            If Not MyHid.IsWindowsXpOrLater() Then
                RaiseEvent OnDebugReport(Me, "OOops We cannot force input and output reports")
            End If

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for a session. It recreates the HID helper and command builder and then runs
    ''' FindTheHid, returning whether a device was opened.
    ''' </summary>
    Public Function Startup() As Boolean
        Try

            ' Initialize variables.
            MyHid = New Hid
            ' A fresh Hid instance means capabilities from any previous session are gone until
            ' FindTheHid reads them again.
            InitializeDisplay()
            CommandBuilder = New HIDCommand()

            ' Find the HID and its capabilities.
            Startup = FindTheHid(False)

        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Device-change messages reach OnDeviceChange before base processing. The registration made in
    ''' FindTheHid or Connect targets this window handle.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            If (m.Msg = Hid.WM_DEVICECHANGE) Then
                Me.OnDeviceChange(m)
            End If
            MyBase.WndProc(m)
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Queries the driver's input buffer count for hidHandle. The count is read into a local and
    ''' goes no further.
    ''' </summary>
    Private Sub GetInputReportBufferSize()
        Try
            Dim numberOfInputBuffers As Integer
            ' Get the number of input buffers.
            MyHid.GetNumberOfInputBuffers(hidHandle, numberOfInputBuffers)
        Catch ex As Exception
            Hid.DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Read-modify-write of FX3 register 4 that sets bit 0 and keeps the other bits, so 0x06
    ''' becomes 0x07. If the read fails, its error is returned and nothing is written.
    ''' </summary>
    Public Function StopFPGADownload() As HIDCommand.ErrorCode
        Dim controlRegister As Byte
        Dim result As HIDCommand.ErrorCode
        result = GetFX3Register(&H4, controlRegister)
        If result = HIDCommand.ErrorCode.HID_ACK Then
            ' The other bits are preserved by ORing into the value just read rather than writing a
            ' constant.
            controlRegister = controlRegister Or &H1
        Else
            Return result
        End If
        result = SetFX3Register(&H4, controlRegister)
        Return result
    End Function

    ''' <summary>
    ''' Returns the fixed 8-bit I2C address for each receiver register map. Any other map value
    ''' throws, so callers such as GetVideoInputI2C fail with an exception rather than an error
    ''' code.
    ''' </summary>
    Public Function GetHMDIRxMapAddress(ByVal map As HIDCommand.HDMIRxMap) As Byte
        Select Case map
            Case HIDCommand.HDMIRxMap.IO
                Return &H98
            Case HIDCommand.HDMIRxMap.CEC
                Return &H80
            Case HIDCommand.HDMIRxMap.INFO
                Return &H7C
            Case HIDCommand.HDMIRxMap.DPLL
                Return &H4C
            Case HIDCommand.HDMIRxMap.KSV
                Return &H64
            Case HIDCommand.HDMIRxMap.EDID
                Return &H6C
            Case HIDCommand.HDMIRxMap.HDMI
                Return &H68
            Case HIDCommand.HDMIRxMap.CP
                Return &H44
            Case Else
                Throw New Exception("GetGUISelectedHMDIRxMapAddress: cbxHDMIRxMap as an invalid index!:")
        End Select
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and accepts it only if the first 20 bytes match a fixed
    ''' pattern: sixteen 0xFF bytes followed by 0xAA 0x99 0x55 0x66.
    ''' </summary>
    Public Function VerifyVideoProcessorFirmware(ByVal Firmware As String) As Boolean
        Using Stream As FileStream = New FileStream(Firmware, FileMode.Open, FileAccess.Read)
            ' Array size from the stream length. An empty file gives an empty array, so the index
            ' checks below throw.
            Dim fileData(CInt(Stream.Length - 1)) As Byte
            Dim bytesToRead As Integer = CInt(Stream.Length)
            Dim index As Integer = 0

            ' Stream.Read may return fewer bytes than asked, so reading repeats until the file is
            ' done or Read returns 0.
            While bytesToRead > 0
                Dim n As Integer = Stream.Read(fileData, index, bytesToRead)

                If n = 0 Then
                    Exit While
                End If

                index += n
                bytesToRead -= n
            End While

            ' VB's And evaluates every term, so a file shorter than 20 bytes throws
            ' IndexOutOfRangeException even when an early byte already differs.
            If (fileData(0) = &HFF) And (fileData(1) = &HFF) And (fileData(2) = &HFF) And (fileData(3) = &HFF) And (fileData(4) = &HFF) And (fileData(5) = &HFF) And (fileData(6) = &HFF) And (fileData(7) = &HFF) _
                And (fileData(8) = &HFF) And (fileData(9) = &HFF) And (fileData(10) = &HFF) And (fileData(11) = &HFF) And (fileData(12) = &HFF) And (fileData(13) = &HFF) And (fileData(14) = &HFF) And (fileData(15) = &HFF) _
                And (fileData(16) = &HAA) And (fileData(17) = &H99) And (fileData(18) = &H55) And (fileData(19) = &H66) Then
                Return True
            End If

            Return False
        End Using
    End Function
    ''' <summary>
    ''' Accepts a file whose first two bytes are 0x43 and 0x59. The whole file is read first, as in
    ''' the video processor check.
    ''' </summary>
    Public Function VerifyUsbControllerFirmware(ByVal Firmware As String) As Boolean
        Using Stream As FileStream = New FileStream(Firmware, FileMode.Open, FileAccess.Read)
            Dim fileData(CInt(Stream.Length - 1)) As Byte
            Dim bytesToRead As Integer = CInt(Stream.Length)
            Dim index As Integer = 0

            While bytesToRead > 0
                Dim n As Integer = Stream.Read(fileData, index, bytesToRead)

                If n = 0 Then
                    Exit While
                End If

                index += n
                bytesToRead -= n
            End While

            ' Needs at least two bytes; a shorter file throws on the index.
            If (fileData(0) = &H43) And (fileData(1) = &H59) Then
                Return True
            End If

            Return False
        End Using
    End Function

    ''' <summary>
    ''' Accepts a file whose first eight bytes are 0x00, six 0xFF and 0x00, after reading it whole.
    ''' </summary>
    Public Function VerifyEdidFirmware(ByVal Firmware As String) As Boolean
        Using Stream As FileStream = New FileStream(Firmware, FileMode.Open, FileAccess.Read)
            Dim fileData(CInt(Stream.Length - 1)) As Byte
            Dim bytesToRead As Integer = CInt(Stream.Length)
            Dim index As Integer = 0

            While bytesToRead > 0
                Dim n As Integer = Stream.Read(fileData, index, bytesToRead)

                If n = 0 Then
                    Exit While
                End If

                index += n
                bytesToRead -= n
            End While

            ' Files shorter than eight bytes throw here because every index is evaluated.
            If (fileData(0) = &H0) And (fileData(1) = &HFF) And (fileData(2) = &HFF) And (fileData(3) = &HFF) And (fileData(4) = &HFF) And (fileData(5) = &HFF) And (fileData(6) = &HFF) And (fileData(7) = &H0) Then
                Return True
            End If

            Return False
        End Using
    End Function

    Private Sub SYRILIA_2_USB3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
