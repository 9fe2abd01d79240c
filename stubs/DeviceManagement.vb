' Stand-in for the SetupAPI and RegisterDeviceNotification calls (setupapi.dll, user32.dll) that find
' HID interfaces and ask Windows for WM_DEVICECHANGE messages. It answers for SimulatedBus.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class DeviceManagement

    ''' <summary>
    ''' Fills devicePathName with the paths of the plugged-in interfaces of the HID class, in the
    ''' bus's order; True when there is at least one.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        Dim HidGuid As Guid
        Hid.HidD_GetHidGuid(HidGuid)
        If myGuid <> HidGuid Then
            Return False
        End If
        Dim MemberIndex As Integer = 0
        For Each Device As SimulatedDevice In SimulatedBus.Devices
            If Device.HidPath IsNot Nothing AndAlso MemberIndex < devicePathName.Length Then
                devicePathName(MemberIndex) = Device.HidPath
                MemberIndex += 1
            End If
        Next
        Return MemberIndex > 0
    End Function

    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        deviceNotificationHandle = SimulatedBus.Register(formHandle)
        Return True
    End Function

    Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        SimulatedBus.Unregister(deviceNotificationHandle)
    End Sub

    ''' <summary>
    ''' True when the device interface that the message names is mydevicePathName, whatever the case.
    ''' </summary>
    Public Function DeviceNameMatch(ByVal m As Message, ByVal mydevicePathName As String) As Boolean
        If m.LParam = IntPtr.Zero Then
            Return False
        End If
        Return String.Equals(Marshal.PtrToStringUni(m.LParam), mydevicePathName, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
