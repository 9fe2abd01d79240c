' Stand-in for Windows' list of devices (the WMI class Win32_PnPEntity): one entry for each plugged-in
' simulated USB device.
Public Class Device

    Public ReadOnly Property PNPDeviceID As String

    Private Sub New(ByVal PNPDeviceID As String)
        Me.PNPDeviceID = PNPDeviceID
    End Sub

    Public Shared Function GetAllDevices() As List(Of Device)
        Return ListOf(Function(Attached) True)
    End Function

    ''' <summary>
    ''' The devices without a working driver: those still waiting in the FX3 bootloader.
    ''' </summary>
    Public Shared Function GetNonWorkingDevices() As List(Of Device)
        Return ListOf(Function(Attached) Attached.IsBootloader AndAlso Attached.BootLoaderRunning)
    End Function

    Private Shared Function ListOf(ByVal Include As Func(Of SimulatedDevice, Boolean)) As List(Of Device)
        Return SimulatedBus.Devices.Where(Include).Select(Function(Attached) New Device(Attached.PNPDeviceID)).ToList()
    End Function

End Class
