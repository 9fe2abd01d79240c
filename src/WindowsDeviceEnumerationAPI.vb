' Declares Cfgmgr32.dll functions and zero-valued flags for finding a device node by instance ID
' and asking Windows to re-enumerate it, plus a device-information structure.
Imports System.Runtime.InteropServices

Public Class WindowsDeviceEnumerationAPI


    Public Const CM_LOCATE_DEVNODE_NORMAL As UInteger = 0UI

    Public Const CR_SUCCESS As Integer = 0

    <DllImport("Cfgmgr32.dll")>
    Public Shared Function CM_Reenumerate_DevNode(ByVal dnDevInst As UInteger, ByVal ulFlags As UInteger) As Integer
    End Function

    <DllImport("Cfgmgr32.dll")>
    Public Shared Function CM_Locate_DevNode(ByRef PdnDevInst As UInteger, <MarshalAs(UnmanagedType.LPWStr)> ByVal pDeviceID As String, ByVal ulFlags As UInteger) As Integer
    End Function

    Public Const CM_REENUMERATE_NORMAL As UInteger = 0UI

    ' Structure to hold device information
    Public Structure SP_DEVINFO_DATA
        Dim cbSize As UInt32
        Dim ClassGuid As Guid
        Dim DevInst As UInt32
        Dim Reserved As IntPtr
    End Structure

End Class
