' Stand-in for Windows' CreateFile (kernel32.dll) as the library opens HID interfaces with it. A handle
' with read and write access is backed by a file: what the library writes there through its own
' FileStream, the simulated device reads as output reports.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32.SafeHandles

Public Class FileIO

    Public Const FILE_SHARE_READ As Integer = &H1
    Public Const FILE_SHARE_WRITE As Integer = &H2
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const OPEN_EXISTING As Integer = 3

    ''' <summary>
    ''' Opens the HID interface at lpFileName. An unknown path gives an invalid handle, and so does a
    ''' keyboard opened for reading or writing: the system owns its reports. Access 0 only allows
    ''' attribute queries.
    ''' </summary>
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As SafeFileHandle
        Dim Device As SimulatedDevice = SimulatedBus.FindByHidPath(lpFileName)
        Dim ReadWrite As Boolean = (dwDesiredAccess And (GENERIC_READ Or GENERIC_WRITE)) <> 0
        If Device Is Nothing OrElse (ReadWrite AndAlso Device.IsKeyboard) Then
            Return New SafeFileHandle(New IntPtr(-1), True)
        End If
        Return SimulatedHandle.Open(Device, ReadWrite)
    End Function

End Class

''' <summary>
''' An open handle on a simulated device's HID interface.
''' </summary>
Friend Class SimulatedHandle

    Private Const OUTPUT_REPORT_LENGTH As Integer = 65
    Private Shared ReadOnly OpenHandles As New ConditionalWeakTable(Of SafeFileHandle, SimulatedHandle)
    Private Shared LastQueryHandle As Integer = 0

    Public ReadOnly Device As SimulatedDevice
    Private ReadOnly Connection As Integer
    Private ReadOnly Reports As FileStream
    Private ReadPosition As Long = 0
    Private LastAnswer As Byte()

    Private Sub New(ByVal Device As SimulatedDevice, ByVal Reports As FileStream)
        Me.Device = Device
        Me.Connection = Device.Connection
        Me.Reports = Reports
    End Sub

    Public Shared Function Open(ByVal Device As SimulatedDevice, ByVal ReadWrite As Boolean) As SafeFileHandle
        Dim Handle As SafeFileHandle
        Dim Reports As FileStream = Nothing
        If ReadWrite Then
            Dim Path As String = IO.Path.GetTempFileName()
            Dim Opening As New FileStream(Path, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            ' The handle outlives this stream: its finalizer must not close it.
            GC.SuppressFinalize(Opening)
            Reports = New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            File.Delete(Path)
            Handle = Opening.SafeFileHandle
        Else
            ' A query handle carries no traffic; it only names the device.
            LastQueryHandle += 1
            Handle = New SafeFileHandle(New IntPtr(&H10000 + LastQueryHandle), False)
        End If
        OpenHandles.Add(Handle, New SimulatedHandle(Device, Reports))
        Return Handle
    End Function

    ''' <summary>
    ''' The open handle's device while it is still plugged in since the handle was opened.
    ''' </summary>
    Public Shared Function Find(ByVal Handle As SafeFileHandle) As SimulatedHandle
        Dim Found As SimulatedHandle = Nothing
        If Handle Is Nothing OrElse Handle.IsInvalid OrElse Handle.IsClosed OrElse Not OpenHandles.TryGetValue(Handle, Found) Then
            Return Nothing
        End If
        If Found.Connection <> Found.Device.Connection Then
            Return Nothing
        End If
        Return Found
    End Function

    ''' <summary>
    ''' The device carries out each output report written since the last call, in order, and this
    ''' gives its answer to the last one. A reset asked for drops the device off and back on once
    ''' the answer is out.
    ''' </summary>
    Public Function ReadAnswer() As Byte()
        If Reports IsNot Nothing Then
            Dim Report(OUTPUT_REPORT_LENGTH - 1) As Byte
            Reports.Position = ReadPosition
            While Reports.Read(Report, 0, Report.Length) = Report.Length
                ReadPosition += Report.Length
                Dim Command(Report.Length - 2) As Byte
                Array.Copy(Report, 1, Command, 0, Command.Length)
                LastAnswer = Device.Execute(Command)
            End While
        End If
        If Device.ResetRequested Then
            Device.ResetRequested = False
            SimulatedBus.Detach(Device)
            SimulatedBus.Attach(Device)
        End If
        Return LastAnswer
    End Function

    ''' <summary>
    ''' Drops the answer waiting to be read.
    ''' </summary>
    Public Sub Flush()
        LastAnswer = Nothing
    End Sub

End Class
