' Declares a two-point line structure and a module of Win32 imports from user32 and kernel32, with
' constants used when calling them. The user32 functions read and change extended window styles,
' poll key state and bring a window forward. The kernel32 functions read volume information and
' system firmware tables.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' 라인 정보
''' </summary>
Public Structure LineData
    Public StartPoint As PointF
    Public EndPoint As PointF
End Structure

''' <summary>
''' Windows API 관련
''' </summary>
Public Module WindowsApi

    ''' <summary>
    ''' GWL_EXSTYLE selects the extended style word for GetWindowLong and SetWindowLong, and OR-ing
    ''' WS_EX_TRANSPARENT into that word lets mouse input pass through the window.
    ''' </summary>
    Friend Const GWL_EXSTYLE As Integer = -20
    Friend Const WS_EX_TRANSPARENT As Integer = &H20
    Friend Const VK_CONTROL As Integer = &H11
    Friend Const SW_RESTORE As Integer = 9

    <DllImport("user32.dll")> Friend Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer : End Function
    <DllImport("user32.dll")> Friend Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer : End Function
    ''' <summary>
    ''' The high bit of the returned Short is set while the key is down, so a negative result means
    ''' the key is pressed.
    ''' </summary>
    <DllImport("user32.dll")> Friend Function GetAsyncKeyState(vKey As Integer) As Short : End Function
    <DllImport("user32.dll")> Friend Function SetForegroundWindow(hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll")> Friend Function ShowWindowAsync(hWnd As IntPtr, nCmdShow As Integer) As Boolean : End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Function GetVolumeInformation(
        ByVal lpRootPathName As String,
        ByVal lpVolumeNameBuffer As StringBuilder,
        ByVal nVolumeNameSize As Integer,
        ByRef lpVolumeSerialNumber As UInteger,
        ByRef lpMaximumComponentLength As UInteger,
        ByRef lpFileSystemFlags As UInteger,
        ByVal lpFileSystemNameBuffer As StringBuilder,
        ByVal nFileSystemNameSize As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Function GetSystemFirmwareTable(
        ByVal firmwareTableProviderSignature As UInteger,
        ByVal firmwareTableID As UInteger,
        ByVal pFirmwareTableBuffer As IntPtr,
        ByVal bufferSize As UInteger) As UInteger
    End Function
End Module
