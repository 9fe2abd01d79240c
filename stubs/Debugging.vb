' Stand-in for the Windows error-text helper (FormatMessage in kernel32.dll) that the library logs
' its API calls with.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class Debugging

    ''' <summary>
    ''' The call's name and the text of the last error that a system call left.
    ''' </summary>
    Public Function ResultOfAPICall(ByVal functionName As String) As String
        Return functionName & " Result = " & New Win32Exception(Marshal.GetLastWin32Error()).Message
    End Function

End Class
