' Reads a settings file through the inherited IniParser and turns its fields into typed, read-only
' properties. The string properties return the raw field for a fixed category and tag pair through
' GetField. The force-update flags pass their field through ConvertBinaryFieldToBoolean, so a
' missing or unreadable value reads as False. HardwareType normalizes the device-type field and
' maps it onto the DeviceType enum. The constructor only forwards the file name to the base class,
' and the properties read fields through GetField whenever they are called.
Option Strict On
Option Explicit On

Imports VBLibraries.Utils.BaseUtility

Public Class IniFileWrapper : Inherits IniParser

    Private Const INI_FILE_NAME As String = "SYRILIA.ini"

    ''' <summary>
    ''' HardwareType compares these constants with the field only after RemoveSpace and UCase, so
    ''' each must be written in upper case or it can never match.
    ''' </summary>
    Public Const SYRILIA_DVI_2_USB3 As String = "DVIUSB"
    Public Const SYRILIA_HDMI_4K_2_USB3 As String = "4K2USB3"
    Public Const SYRILIA_VGA_2_USB3 As String = "VGA2USB3"
    Public Const SYRILIA_SDI_2_USB3 As String = "SDI2USB3"
    Public Const MIRORIA_HUB_2_USB3 As String = "MIRORIAHUB"
    Public Const SYRILIA_SHARE_DUAL As String = "SHARE"
    Public Const SYRILIA_SHARE_SINGLE As String = "SHARE-SINGLE"

    Private Const CATEGORY_FILE_VERSION As String = "File Version"
    Private Const CATEGORY_SETUP As String = "Setup"
    Private Const CATEGORY_HARDWARE As String = "Hardware"
    Private Const CATEGORY_DEVICE_FIRMWARE As String = "Device Firmware"
    Private Const CATEGORY_DEVICE_VERSION As String = "Device Version"
    Private Const CATEGORY_FORCE_UPDATE As String = "Force Update"

    ''' <summary>
    ''' The same tag text means different things in different categories: "USB Controller" names a
    ''' firmware file under Device Firmware, a version under Device Version and a flag under Force
    ''' Update.
    ''' </summary>
    Private Const TAG_FILE_VERSION As String = "version"
    Private Const TAG_CARD_TYPE As String = "Device Type"
    Private Const TAG_FIRMWARE_VIDEO_PROCESSOR As String = "Video Processor"
    Private Const TAG_FIRMWARE_USB_CONTROLLER As String = "USB Controller"
    Private Const TAG_FIRMWARE_EDID As String = "EDID"
    Private Const TAG_FIRMWARE_EDIDHD As String = "EDIDHD"
    Private Const TAG_FIRMWARE_FORCE_UPDATE As String = "Force"

    ''' <summary>
    ''' UnknownDevice is declared first, so it has the value 0 and is the enum's default.
    ''' </summary>
    Enum DeviceType
        UnknownDevice
        DVI_2_USB3
        HDMI_4K_2_USB3
        VGA_2_USB3
        SDI_2_USB3
        MIRORIAHUB
        SHARE_DUAL
        SHARE_SINGLE
    End Enum

    ''' <summary>
    ''' FileName is handed unchanged to IniParser.
    ''' </summary>
    Public Sub New(ByVal FileName As String)
        MyBase.New(FileName)
    End Sub

    Public ReadOnly Property FileVersion() As String
        Get
            Return GetField(CATEGORY_FILE_VERSION, TAG_FILE_VERSION)
        End Get
    End Property
    Public ReadOnly Property USBControllerFirmwareFile() As String
        Get
            Return GetField(CATEGORY_DEVICE_FIRMWARE, TAG_FIRMWARE_USB_CONTROLLER)
        End Get
    End Property
    Public ReadOnly Property VideoProcessorFirmwareFile() As String
        Get
            Return GetField(CATEGORY_DEVICE_FIRMWARE, TAG_FIRMWARE_VIDEO_PROCESSOR)
        End Get
    End Property
    Public ReadOnly Property EDIDFile() As String
        Get
            Return GetField(CATEGORY_DEVICE_FIRMWARE, TAG_FIRMWARE_EDID)
        End Get
    End Property
    Public ReadOnly Property EDIDHDFile() As String
        Get
            Return GetField(CATEGORY_DEVICE_FIRMWARE, TAG_FIRMWARE_EDIDHD)
        End Get
    End Property
    Public ReadOnly Property USBControllerFirmwareVersion() As String
        Get
            Return GetField(CATEGORY_DEVICE_VERSION, TAG_FIRMWARE_USB_CONTROLLER)
        End Get
    End Property
    Public ReadOnly Property VideoProcessorFirmwareVersion() As String
        Get
            Return GetField(CATEGORY_DEVICE_VERSION, TAG_FIRMWARE_VIDEO_PROCESSOR)
        End Get
    End Property
    Public ReadOnly Property EDIDVersion() As String
        Get
            Return GetField(CATEGORY_DEVICE_VERSION, TAG_FIRMWARE_EDID)
        End Get
    End Property
    ''' <summary>
    ''' Each Force property is independent: ForceUpdate reads its own "Force" tag and is not
    ''' combined with the per-component flags.
    ''' </summary>
    Public ReadOnly Property ForceEDIDUpdate() As Boolean
        Get
            Return ConvertBinaryFieldToBoolean(CATEGORY_FORCE_UPDATE, TAG_FIRMWARE_EDID)
        End Get
    End Property
    Public ReadOnly Property ForceUSBControllerUpdate() As Boolean
        Get
            Return ConvertBinaryFieldToBoolean(CATEGORY_FORCE_UPDATE, TAG_FIRMWARE_USB_CONTROLLER)
        End Get
    End Property
    Public ReadOnly Property ForceVideoProcessorUpdate() As Boolean
        Get
            Return ConvertBinaryFieldToBoolean(CATEGORY_FORCE_UPDATE, TAG_FIRMWARE_VIDEO_PROCESSOR)
        End Get
    End Property
    Public ReadOnly Property ForceUpdate() As Boolean
        Get
            Return ConvertBinaryFieldToBoolean(CATEGORY_FORCE_UPDATE, TAG_FIRMWARE_FORCE_UPDATE)
        End Get
    End Property

    Public ReadOnly Property HardwareType() As DeviceType
        Get
            Dim dt As String = GetField(CATEGORY_HARDWARE, TAG_CARD_TYPE)
            ' An empty field returns UnknownDevice at once, before any normalization.
            If dt = "" Then
                Return DeviceType.UnknownDevice
            End If

            ' Normalizing first lets case differences in the file still match, e.g. "vga2usb3"
            ' becomes "VGA2USB3" and maps to VGA_2_USB3.
            dt = RemoveSpace(dt)
            dt = UCase(dt)

            Select Case dt
                Case SYRILIA_DVI_2_USB3
                    Return DeviceType.DVI_2_USB3
                Case SYRILIA_HDMI_4K_2_USB3
                    Return DeviceType.HDMI_4K_2_USB3
                Case SYRILIA_VGA_2_USB3
                    Return DeviceType.VGA_2_USB3
                Case SYRILIA_SDI_2_USB3
                    Return DeviceType.SDI_2_USB3
                Case MIRORIA_HUB_2_USB3
                    Return DeviceType.MIRORIAHUB
                Case SYRILIA_SHARE_DUAL
                    Return DeviceType.SHARE_DUAL
                Case SYRILIA_SHARE_SINGLE
                    Return DeviceType.SHARE_SINGLE
                ' Any text that matches none of the constants maps to UnknownDevice rather than
                ' raising an error.
                Case Else
                    Return DeviceType.UnknownDevice
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Turns a 0/1 field into a Boolean: the space-stripped text is converted with CByte only when
    ''' isNumber accepts it with bounds 0 and 1; 0 gives False and any other accepted value gives
    ''' True.
    ''' </summary>
    Private Function ConvertBinaryFieldToBoolean(ByVal Category As String, ByVal Label As String) As Boolean
        Try
            Dim sFieldContents As String = RemoveSpace(GetField(Category, Label))
            If isNumber(sFieldContents, 0, 1) Then
                Dim b As Byte = CByte(sFieldContents)
                If b = 0 Then
                    Return False
                Else
                    Return True
                End If
            Else
                ' Text that isNumber rejects, including an empty field, is treated as False.
                Return False
            End If
        Catch ex As Exception
            ' Any exception, whether from GetField, RemoveSpace or CByte, also yields False, so
            ' the Force properties never throw.
            Return False
        End Try
    End Function

End Class
