' Stand-in for Cypress's CyUSB library (CyUSB.dll): the list of devices on the CyUSB driver and the
' FX3's firmware download. Its devices are the FX3 bootloaders plugged into SimulatedBus.
Imports System.IO

Namespace CyUSB

    Public Enum FX3_FWDWNLOAD_ERROR_CODE
        SUCCESS = 0
        FAILED
    End Enum

    Public Enum FX3_FWDWNLOAD_MEDIA_TYPE
        RAM
        SPIFLASH
    End Enum

    Public Class CyConst

        Public Const DEVICES_CYUSB As Byte = &H1

        ''' <summary>
        ''' The driver class that the caller set. Every simulated bootloader sits on the CyUSB driver,
        ''' so a USBDeviceList holds them whatever the class.
        ''' </summary>
        Friend Shared ClassGuid As Guid

        Public Shared Sub SetClassGuid(ByVal guid As String)
            ClassGuid = New Guid(guid)
        End Sub

    End Class

    Public Class CyUSBDevice

        Friend ReadOnly Device As SimulatedDevice

        Friend Sub New(ByVal Device As SimulatedDevice)
            Me.Device = Device
        End Sub

        Public ReadOnly Property FriendlyName As String
            Get
                Return "FX3 bootloader " & Device.PNPDeviceID
            End Get
        End Property

        Public ReadOnly Property ProductID As Integer
            Get
                Return Device.ProductID
            End Get
        End Property

    End Class

    Public Class CyFX3Device
        Inherits CyUSBDevice

        Friend Sub New(ByVal Device As SimulatedDevice)
            MyBase.New(Device)
        End Sub

        Public Function IsBootLoaderRunning() As Boolean
            Return Device.BootLoaderRunning
        End Function

        ''' <summary>
        ''' Sends an FX3 image (it starts with "CY") to the device. Into RAM, the bootloader hands over
        ''' to the image; into SPIFLASH, the image is written from address 0, where the FX3 boots from.
        ''' </summary>
        Public Function DownloadFw(ByVal fwFile As String, ByVal enMediaType As FX3_FWDWNLOAD_MEDIA_TYPE) As FX3_FWDWNLOAD_ERROR_CODE
            If Not File.Exists(fwFile) OrElse Not SimulatedBus.Devices.Contains(Device) Then
                Return FX3_FWDWNLOAD_ERROR_CODE.FAILED
            End If
            Dim Image As Byte() = File.ReadAllBytes(fwFile)
            If Image.Length < 2 OrElse Image(0) <> &H43 OrElse Image(1) <> &H59 Then
                Return FX3_FWDWNLOAD_ERROR_CODE.FAILED
            End If
            If enMediaType = FX3_FWDWNLOAD_MEDIA_TYPE.RAM Then
                If Not Device.BootLoaderRunning Then
                    Return FX3_FWDWNLOAD_ERROR_CODE.FAILED
                End If
                Device.BootLoaderRunning = False
            Else
                If Image.Length > Device.Flash.Length Then
                    Return FX3_FWDWNLOAD_ERROR_CODE.FAILED
                End If
                Array.Copy(Image, Device.Flash, Image.Length)
            End If
            Return FX3_FWDWNLOAD_ERROR_CODE.SUCCESS
        End Function

        Public Function GetFwErrorString(ByVal ErrorCode As FX3_FWDWNLOAD_ERROR_CODE) As String
            Return ErrorCode.ToString()
        End Function

    End Class

    ''' <summary>
    ''' The FX3 bootloaders plugged in, kept up to date as they come and go.
    ''' </summary>
    Public Class USBDeviceList

        Private ReadOnly Items As New List(Of CyUSBDevice)

        Public Event DeviceAttached As EventHandler
        Public Event DeviceRemoved As EventHandler

        Public Sub New(ByVal DeviceMask As Byte)
            If (DeviceMask And CyConst.DEVICES_CYUSB) = 0 Then
                Return
            End If
            For Each Device As SimulatedDevice In SimulatedBus.Devices
                Attached(Device)
            Next
            AddHandler SimulatedBus.DeviceAttached, AddressOf Attached
            AddHandler SimulatedBus.DeviceRemoved, AddressOf Removed
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As CyUSBDevice
            Get
                Return Items(index)
            End Get
        End Property

        Private Sub Attached(ByVal Device As SimulatedDevice)
            If Device.IsBootloader Then
                Items.Add(New CyFX3Device(Device))
                RaiseEvent DeviceAttached(Me, EventArgs.Empty)
            End If
        End Sub

        Private Sub Removed(ByVal Device As SimulatedDevice)
            If Items.RemoveAll(Function(Item) Item.Device Is Device) > 0 Then
                RaiseEvent DeviceRemoved(Me, EventArgs.Empty)
            End If
        End Sub

    End Class

End Namespace
