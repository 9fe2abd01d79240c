' Stand-in for the Windows HID API (hid.dll) and the window messages of device changes, as the library
' calls them. It answers for the simulated devices of SimulatedBus.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32.SafeHandles

Public Class Hid

    Public Const WM_DEVICECHANGE As Integer = &H219
    Public Const DBT_DEVICEARRIVAL As Integer = &H8000
    Public Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Public Const DBT_DEVNODES_CHANGED As Integer = &H7

    Private Const INPUT_BUFFERS As Integer = 32
    Private Const REPORT_LENGTH As Short = 65
    Private Shared ReadOnly HidGuid As New Guid("4d1e55b2-f16f-11cf-88cb-001111000030")

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Integer
        Public VendorID As UShort
        Public ProductID As UShort
        Public VersionNumber As UShort
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As Short
        Public UsagePage As Short
        Public InputReportByteLength As Short
        Public OutputReportByteLength As Short
    End Structure

    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
        HidGuid = Hid.HidGuid
    End Sub

    ''' <summary>
    ''' Fills the vendor, product and release number of the device behind the handle; False for a
    ''' handle that names no plugged-in device.
    ''' </summary>
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
        Dim Handle As SimulatedHandle = SimulatedHandle.Find(HidDeviceObject)
        If Handle Is Nothing Then
            Return False
        End If
        Attributes.VendorID = CUShort(Handle.Device.VendorID)
        Attributes.ProductID = CUShort(Handle.Device.ProductID)
        ' The release number is the USB controller firmware's version, major in the high byte.
        Attributes.VersionNumber = CUShort(Handle.Device.FX3Registers(0) * 256 + Handle.Device.FX3Registers(1))
        Return True
    End Function

    ''' <summary>
    ''' A keyboard reports the generic desktop keyboard usage; a SYRILIA device a vendor-defined
    ''' usage. Both have 65-byte reports: the report ID and 64 bytes.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim Caps As New HIDP_CAPS
        Dim Handle As SimulatedHandle = SimulatedHandle.Find(hidHandle)
        If Handle IsNot Nothing Then
            If Handle.Device.IsKeyboard Then
                Caps.UsagePage = &H1
                Caps.Usage = &H6
            Else
                Caps.UsagePage = &HFF00S
                Caps.Usage = &H1
            End If
            Caps.InputReportByteLength = REPORT_LENGTH
            Caps.OutputReportByteLength = REPORT_LENGTH
        End If
        Return Caps
    End Function

    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        If MyCapabilities.UsagePage = &H1 AndAlso MyCapabilities.Usage = &H2 Then
            Return "mouse"
        ElseIf MyCapabilities.UsagePage = &H1 AndAlso MyCapabilities.Usage = &H6 Then
            Return "keyboard"
        End If
        Return String.Format("usage page {0:X4}, usage {1:X4}", MyCapabilities.UsagePage, MyCapabilities.Usage)
    End Function

    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Dim Handle As SimulatedHandle = SimulatedHandle.Find(hidHandle)
        If Handle Is Nothing Then
            Return False
        End If
        Handle.Flush()
        Return True
    End Function

    Public Function GetNumberOfInputBuffers(ByVal hidDeviceObject As SafeFileHandle, ByRef numberOfInputBuffers As Integer) As Boolean
        If SimulatedHandle.Find(hidDeviceObject) Is Nothing Then
            Return False
        End If
        numberOfInputBuffers = INPUT_BUFFERS
        Return True
    End Function

    ''' <summary>
    ''' Gives the device's answer to the last output report written through the handle, as an input
    ''' report with report ID 0. False when the device has gone or has nothing to answer.
    ''' </summary>
    Public Function GetInputReportViaControlTransfer(ByVal readHandle As SafeFileHandle, ByRef inputReportBuffer As Byte()) As Boolean
        Dim Handle As SimulatedHandle = SimulatedHandle.Find(readHandle)
        If Handle Is Nothing Then
            Return False
        End If
        Dim Answer As Byte() = Handle.ReadAnswer()
        If Answer Is Nothing Then
            Return False
        End If
        Array.Clear(inputReportBuffer, 0, inputReportBuffer.Length)
        Array.Copy(Answer, 0, inputReportBuffer, 1, Math.Min(Answer.Length, inputReportBuffer.Length - 1))
        Return True
    End Function

    Public Function IsWindowsXpOrLater() As Boolean
        Return Environment.OSVersion.Version >= New Version(5, 1)
    End Function

    ''' <summary>
    ''' Shows the exception in a message box, as the Windows library does.
    ''' </summary>
    Public Shared Sub DisplayException(ByVal Name As String, ByVal e As Exception)
        MessageBox.Show("Exception: " & e.Message & ControlChars.CrLf & "Module: " & Name & ControlChars.CrLf & "Method: " & e.TargetSite?.Name, "Unexpected Exception", MessageBoxButtons.OK)
    End Sub

End Class
