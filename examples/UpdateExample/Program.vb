' Updates the first SYRILIA device found from an update file:
'     UpdateExample.exe <update file>
' Each part whose file the update file names is checked, then uploaded when the update file forces
' it or names another version than the device's. File names are relative to the update file.
Imports System.IO
Imports DorbeTix

''' <summary>
''' Parts are handled in a fixed order: USB controller, then video processor, then EDID. Each part
''' is verified before the decision to upload, so a bad file is reported even when the device is up
''' to date.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 for a wrong argument count and 1 when no device starts. Otherwise it returns 0,
    ''' even when a part is skipped or fails.
    ''' </summary>
    Function Main(ByVal Args As String()) As Integer
        If Args.Length <> 1 Then
            Console.WriteLine("Usage: UpdateExample <update file>")
            Return 2
        End If
        Dim Update As New IniFileWrapper(Args(0))
        ' Relative names resolve against the update file's own folder, even when the argument
        ' itself is a relative path.
        Dim Folder As String = Path.GetDirectoryName(Path.GetFullPath(Args(0)))
        Dim Syrilia As New SYRILIA_2_USB3
        ' Holds the last printed quarter and is shared by every upload. Percents 0, 3, 25, 26 and
        ' 50 print only 0, 25 and 50. Starting at -1 makes the first report print.
        Dim Quarter As Integer = -1
        AddHandler Syrilia.OnSYRILIAActionReport, Sub(Sender, Report) Console.WriteLine(Report)
        AddHandler Syrilia.OnTaskProgression,
            Sub(Sender, Percent)
                If Percent \ 25 <> Quarter Then
                    Quarter = Percent \ 25
                    Console.WriteLine("  " & Percent & "%")
                End If
            End Sub

        If Not Syrilia.Startup() Then
            Console.WriteLine("No SYRILIA device found.")
            Return 1
        End If
        Dim Controller, Processor As SYRILIA_2_USB3.version
        Dim Edid As Byte
        Syrilia.GetUSB3ControllerVersion(Controller)
        Syrilia.GetVideoProcessorVersion(Processor)
        Syrilia.GetEDIDVersion(Edid)
        Console.WriteLine("Device: " & SYRILIA_2_USB3.ReturnDeviceName())
        Console.WriteLine("USB controller " & Text(Controller) & ", video processor " & Text(Processor) & ", EDID " & Edid)

        Dim Forced As Boolean = Update.ForceUpdate
        UpdatePart("USB controller", Folder, Update.USBControllerFirmwareFile, AddressOf Syrilia.VerifyUsbControllerFirmware,
            Forced OrElse Update.ForceUSBControllerUpdate OrElse Update.USBControllerFirmwareVersion <> Text(Controller),
            Function(File) Syrilia.UploadUSBControllerFirmwareToEEPROM(File))
        UpdatePart("Video processor", Folder, Update.VideoProcessorFirmwareFile, AddressOf Syrilia.VerifyVideoProcessorFirmware,
            Forced OrElse Update.ForceVideoProcessorUpdate OrElse Update.VideoProcessorFirmwareVersion <> Text(Processor),
            Function(File) Syrilia.UploadVideoProcessorToEEPROM(File))
        UpdatePart("EDID", Folder, Update.EDIDFile, AddressOf Syrilia.VerifyEdidFirmware,
            Forced OrElse Update.ForceEDIDUpdate OrElse Update.EDIDVersion <> CStr(Edid),
            Function(File) Syrilia.UploadEdidToEEPROM(File))

        Syrilia.Shutdown()
        Return 0
    End Function

    ''' <summary>
    ''' Gives 1 and 2 as "1.2", without padding. So "1.02" in the update file counts as different
    ''' and forces an upload.
    ''' </summary>
    Private Function Text(ByVal Version As SYRILIA_2_USB3.version) As String
        Return Version.Major & "." & Version.Minor
    End Function

    Private Sub UpdatePart(ByVal Part As String, ByVal Folder As String, ByVal FileName As String, ByVal Verify As Func(Of String, Boolean), ByVal Needed As Boolean, ByVal Upload As Func(Of String, Boolean))
        If FileName = "" Then
            Return
        End If
        Dim Firmware As String = Path.Combine(Folder, FileName)
        ' OrElse keeps Verify from running on a missing file.
        If Not File.Exists(Firmware) OrElse Not Verify(Firmware) Then
            Console.WriteLine(Part & ": " & FileName & " is not a valid file, skipped.")
        ElseIf Not Needed Then
            Console.WriteLine(Part & ": up to date.")
        ElseIf Not Upload(Firmware) Then
            Console.WriteLine(Part & ": update failed.")
        End If
    End Sub

End Module
