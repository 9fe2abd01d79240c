' Stand-in for the USB bus and for Windows' device notifications: which simulated devices are
' plugged in, and the WM_DEVICECHANGE messages that registered windows get when one comes or goes.
' Tests and tries call Attach and Detach; the library never does.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class SimulatedBus

    Private Shared ReadOnly AttachedDevices As New List(Of SimulatedDevice)
    Private Shared ReadOnly NotifiedWindows As New Dictionary(Of IntPtr, IntPtr)
    Private Shared LastNotification As Integer = 0

    Public Shared Event DeviceAttached(ByVal Device As SimulatedDevice)
    Public Shared Event DeviceRemoved(ByVal Device As SimulatedDevice)

    ''' <summary>
    ''' When a program starts, a keyboard of another vendor and then one SYRILIA 4K2USB3 with a
    ''' W25Q16 flash are plugged in.
    ''' </summary>
    Shared Sub New()
        AttachedDevices.Add(New SimulatedDevice(&H46D, &HC31C, IsKeyboard:=True))
        AttachedDevices.Add(New SimulatedDevice(&H2997, &H4, 2))
    End Sub

    Public Shared ReadOnly Property Devices As SimulatedDevice()
        Get
            Return AttachedDevices.ToArray()
        End Get
    End Property

    Public Shared Sub Attach(ByVal Device As SimulatedDevice)
        Device.Connection += 1
        AttachedDevices.Add(Device)
        RaiseEvent DeviceAttached(Device)
        Notify(Hid.DBT_DEVICEARRIVAL, Device)
    End Sub

    ''' <summary>
    ''' Unplugs the device: its open handles stop working and registered windows get the removal.
    ''' </summary>
    Public Shared Sub Detach(ByVal Device As SimulatedDevice)
        If Not AttachedDevices.Remove(Device) Then
            Return
        End If
        Device.Connection += 1
        RaiseEvent DeviceRemoved(Device)
        Notify(Hid.DBT_DEVICEREMOVECOMPLETE, Device)
    End Sub

    ''' <summary>
    ''' The device that answers through the HID interface with this path, or Nothing.
    ''' </summary>
    Friend Shared Function FindByHidPath(ByVal Path As String) As SimulatedDevice
        Return AttachedDevices.Find(Function(Device) Path IsNot Nothing AndAlso String.Equals(Device.HidPath, Path, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Shared Function Register(ByVal Window As IntPtr) As IntPtr
        LastNotification += 1
        Dim Notification As New IntPtr(LastNotification)
        NotifiedWindows(Notification) = Window
        Return Notification
    End Function

    Friend Shared Sub Unregister(ByVal Notification As IntPtr)
        NotifiedWindows.Remove(Notification)
    End Sub

    ''' <summary>
    ''' Hands WM_DEVICECHANGE to each registered window's own WndProc. LParam points to the device
    ''' interface's path, a Unicode string.
    ''' </summary>
    Private Shared Sub Notify(ByVal Reason As Integer, ByVal Device As SimulatedDevice)
        If Device.HidPath Is Nothing Then
            Return
        End If
        Dim Name As IntPtr = Marshal.StringToHGlobalUni(Device.HidPath)
        Dim WndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
        Try
            For Each Window As IntPtr In NotifiedWindows.Values.ToArray()
                Dim Target As Control = Control.FromHandle(Window)
                If Target IsNot Nothing Then
                    WndProc.Invoke(Target, {Message.Create(Window, Hid.WM_DEVICECHANGE, New IntPtr(Reason), Name)})
                End If
            Next
        Finally
            Marshal.FreeHGlobal(Name)
        End Try
    End Sub

End Class
