Imports System.Runtime.InteropServices

' Create Process Info Class to hold process info
<StructLayout(LayoutKind.Sequential)> _
Public Class ProcessInfo
    ''' <summary>
    ''' The field order follows the native process-information structure, and sequential layout
    ''' keeps it, so CreateProcess can fill these fields in place.
    ''' </summary>
    Public hProcess As IntPtr
    Public hThread As IntPtr
    Public ProcessId As Integer
    Public ThreadId As Integer
End Class

Public Class Process

#Region " Win API Structures and ProcessApis "

    <DllImport("CoreDll.DLL", EntryPoint:="CreateProcess", SetLastError:=True)> _
    Private Shared Function CreateProcess(ByVal imageName As String, ByVal cmdLine As String, ByVal lpProcessAttributes As IntPtr, ByVal lpThreadAttributes As IntPtr, ByVal boolInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As IntPtr, ByVal lpszCurrentDir As IntPtr, ByVal si As Byte(), ByVal pi As ProcessInfo) As Integer
    End Function

    <DllImport("CoreDll.dll", EntryPoint:="GetLastError")> _
    Private Shared Function GetLastError() As Integer
    End Function


    ' Create a Process (Exe Only)
    Public Shared Function CreateProc(ByVal ExeName As String, ByVal CmdLine As String, ByVal pi As ProcessInfo) As Boolean
        ' Because pi is passed ByVal, an object created here gives the native call somewhere to
        ' write, but the caller never sees the handles.
        If (pi Is Nothing) Then pi = New ProcessInfo
        ' A zeroed 128-byte block is passed as the startup-info argument.
        Dim bInfo(127) As Byte
        ' The process is created with no inherited handles, no creation flags and default
        ' environment and directory. A nonzero native result means success.
        Return (CreateProcess(ExeName, CmdLine, IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, bInfo, pi) <> 0)
    End Function
#End Region

End Class
