Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The bench that each device test starts on: only the keyboard stays plugged in. It answers the
''' message boxes and file dialogs that the library shows, keeping each message's text, and closes
''' what it opened when the test ends.
''' </summary>
Public Class Bench
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' The file that the next file dialog opens; Nothing cancels the dialog.
    ''' </summary>
    Public FileToOpen As String
    Private ReadOnly Opened As New List(Of SYRILIA_2_USB3)
    Private WithEvents Clock As New Timer With {.Interval = 20}

    Public Sub New()
        For Each Device As SimulatedDevice In SimulatedBus.Devices
            If Not Device.IsKeyboard Then
                SimulatedBus.Detach(Device)
            End If
        Next
        Clock.Start()
    End Sub

    Public Shared Function Plug(ByVal Vendor As Integer, ByVal Product As Integer, Optional ByVal Layout As Byte = 2) As SimulatedDevice
        Dim Device As New SimulatedDevice(Vendor, Product, Layout)
        SimulatedBus.Attach(Device)
        Return Device
    End Function

    ''' <summary>
    ''' A library object as a caller makes one; started when a SYRILIA device is plugged in.
    ''' </summary>
    Public Function NewSyrilia() As SYRILIA_2_USB3
        Dim Syrilia As New SYRILIA_2_USB3
        Opened.Add(Syrilia)
        Return Syrilia
    End Function

    ''' <summary>
    ''' Plugs a 4K2USB3 with this flash layout in and starts a library object on it.
    ''' </summary>
    Public Function Open(Optional ByVal Layout As Byte = 2, Optional ByRef Device As SimulatedDevice = Nothing) As SYRILIA_2_USB3
        Device = Plug(&H2997, &H4, Layout)
        Dim Syrilia As SYRILIA_2_USB3 = NewSyrilia()
        Assert.True(Syrilia.Startup())
        Return Syrilia
    End Function

    Public Shared Function FileOf(ByVal Data As Byte()) As String
        Dim Name As String = Path.GetTempFileName()
        File.WriteAllBytes(Name, Data)
        Return Name
    End Function

    Public Shared Function RandomBytes(ByVal Length As Integer, Optional ByVal Seed As Integer = 1) As Byte()
        Dim Data(Length - 1) As Byte
        Call New Random(Seed).NextBytes(Data)
        Return Data
    End Function

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        For Each Shown As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If Shown.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(Shown.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Shown)))
                Shown.Close()
            ElseIf Shown.GetType().Name = "DialogForm" Then
                If FileToOpen IsNot Nothing Then
                    Dim NameLabel As Label = Shown.Controls.OfType(Of Label)().First(Function(Label) Label.Text = "File name:")
                    Shown.Controls.OfType(Of ComboBox)().First(Function(Box) Box.Top = NameLabel.Top).Text = FileToOpen
                End If
                Shown.Controls.OfType(Of Button)().First(Function(Button) Button.Text = If(FileToOpen Is Nothing, "Cancel", "Open")).PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Stop()
        For Each Syrilia As SYRILIA_2_USB3 In Opened
            Syrilia.Dispose()
        Next
    End Sub

End Class
