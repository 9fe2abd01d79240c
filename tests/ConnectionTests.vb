''' <summary>
''' Tests of how the library object finds, opens, loses and regains a simulated capture device. Each
''' test starts from the Bench constructor, which leaves only the keyboard attached, and then plugs
''' devices with Plug or Open. Unplugging and replugging go through SimulatedBus.Detach and Attach,
''' which send WM_DEVICECHANGE to each window the library registered. Events from OnDeviceConnected,
''' OnDeviceDisconnected and OnDebugReport are collected in lists and compared in order afterwards.
''' A closed or unplugged connection is shown by a register read that must fail and leave its output
''' byte at 7.
''' </summary>
Public Class ConnectionTests
    Inherits Bench

    <Fact>
    Public Sub StartupAndConnectOpenTheDevicePastTheKeyboard()
        Dim Older As SimulatedDevice = Plug(&H2997, &H1)
        Dim Device As SimulatedDevice = Plug(&H2997, &H4)
        Dim Syrilia As SYRILIA_2_USB3 = NewSyrilia()
        Dim Connected As New List(Of String)
        AddHandler Syrilia.OnDeviceConnected, Sub(Sender, Path) Connected.Add(Path)

        Assert.True(Syrilia.Startup())
        Syrilia.CloseConnection()
        Assert.True(Syrilia.Connect(Device.HidPath))

        ' Startup reports the first matching device, Older, which was plugged before Device; the
        ' keyboard ahead of both on the bus is skipped. Connect then reports the device named by
        ' its path.
        Assert.Equal({Older.HidPath, Device.HidPath}, Connected)
        Dim Value As Byte
        ' FX3 register 2 reads back the layout given to the SimulatedDevice constructor, which is
        ' 2 by Plug's default. An ACK carrying 2 shows that commands reach a device after Connect.
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, Syrilia.GetFX3Register(2, Value))
        Assert.Equal(2, Value)
    End Sub

    <Fact>
    Public Sub StartupWithoutADeviceReportsItNotFound()
        Dim Syrilia As SYRILIA_2_USB3 = NewSyrilia()
        Dim Reports As New List(Of String)
        AddHandler Syrilia.OnDebugReport, Sub(Sender, Report) Reports.Add(Report)

        ' Bench has left only the keyboard, so Startup finds no device, returns False and says so
        ' through OnDebugReport.
        Assert.False(Syrilia.Startup())
        Assert.Contains("Device not found.", Reports)
    End Sub

    <Fact>
    Public Sub ListsEveryPluggedDevice()
        Dim First As SimulatedDevice = Plug(&H2997, &H4)
        Dim Second As SimulatedDevice = Plug(&H2997, &H5)
        Dim Syrilia As SYRILIA_2_USB3 = NewSyrilia()

        ' Paths come back in plug order. After both devices are detached, the test expects Nothing
        ' rather than an empty array.
        Assert.Equal({First.HidPath, Second.HidPath}, Syrilia.ListSYRILIADevice())
        Assert.Equal(2, Syrilia.GetNumberOfSYRILIADevice())
        Assert.True(Syrilia.IsDevicePresent(Second.HidPath))
        ' One extra character at the end of the path must not match, so presence is tested against
        ' the whole path.
        Assert.False(Syrilia.IsDevicePresent(Second.HidPath & "x"))
        Assert.True(Syrilia.IsDevicePresent())

        SimulatedBus.Detach(First)
        SimulatedBus.Detach(Second)
        Assert.Null(Syrilia.ListSYRILIADevice())
        Assert.Equal(0, Syrilia.GetNumberOfSYRILIADevice())
        Assert.False(Syrilia.IsDevicePresent())
    End Sub

    <Fact>
    Public Sub UnpluggingTheOpenDeviceDisconnectsItOnce()
        Dim Device As SimulatedDevice = Nothing
        Dim Syrilia As SYRILIA_2_USB3 = Open(, Device)
        Dim Disconnected As New List(Of String)
        AddHandler Syrilia.OnDeviceDisconnected, Sub(Sender, Path) Disconnected.Add(Path)

        SimulatedBus.Detach(Device)
        SimulatedBus.Attach(Device)
        ' A single disconnect is expected: the reattach must not reopen the device, so the second
        ' removal raises nothing.
        SimulatedBus.Detach(Device)

        Assert.Equal({Device.HidPath}, Disconnected)
        Dim Value As Byte = 7
        Assert.Equal(HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID, Syrilia.GetFX3Register(2, Value))
        Assert.Equal(7, Value)
    End Sub

    <Fact>
    Public Sub ClosingDisconnectsAndStopsTheNotifications()
        ' Both ways of closing get the same checks. The extra Shutdown and the later Detach must
        ' add no event, report or message box, which shows that notifications stopped with the
        ' close.
        For Each Close As Action(Of SYRILIA_2_USB3) In {Sub(Syrilia) Syrilia.CloseConnection(), Sub(Syrilia) Syrilia.Shutdown()}
            Dim Device As SimulatedDevice = Nothing
            Dim Syrilia As SYRILIA_2_USB3 = Open(, Device)
            Dim Reports As New List(Of String)
            AddHandler Syrilia.OnDeviceDisconnected, Sub(Sender, Path) Reports.Add("disconnected")
            AddHandler Syrilia.OnDebugReport, Sub(Sender, Report) Reports.Add(Report)

            Close(Syrilia)
            Syrilia.Shutdown()
            SimulatedBus.Detach(Device)

            Assert.Equal({"disconnected"}, Reports)
            Dim Value As Byte = 7
            Assert.Equal(HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID, Syrilia.GetFX3Register(2, Value))
            Assert.Equal(7, Value)
        Next
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub ResetDropsTheDeviceOffAndBringsItBack()
        Dim Device As SimulatedDevice = Nothing
        Dim Syrilia As SYRILIA_2_USB3 = Open(, Device)
        Dim Events As New List(Of String)
        AddHandler Syrilia.OnDeviceDisconnected, Sub(Sender, Path) Events.Add("disconnected")
        AddHandler Syrilia.OnDeviceConnected, Sub(Sender, Path) Events.Add("connected")
        AddHandler Syrilia.OnDebugReport, Sub(Sender, Report) If Report = "SYRILIA device attached." Then Events.Add("attached")

        Assert.True(Syrilia.ResetDevice())
        ' ResetDevice is expected to return only after the device has dropped off and the attached
        ' report has come in, with no connected event yet.
        Assert.Equal({"disconnected", "attached"}, Events)
        Assert.True(Syrilia.IsDevicePresent(Device.HidPath))

        Dim Value As Byte
        Assert.Equal(HIDCommand.ErrorCode.HID_ACK, Syrilia.GetFX3Register(2, Value))
        ' The connected event is expected to follow the first command after the reset, not the
        ' reset itself.
        Assert.Equal("connected", Events.Last())
    End Sub

End Class
