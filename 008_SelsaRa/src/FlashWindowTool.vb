Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Public Class FlashWindowTool
#Region "Logic"

    Private Const FLASHW_STOP As Integer = 0 '     Stop flashing. The system restores the window to its original state. 
    Private Const FLASHW_CAPTION As Integer = 1 ' Flash the window caption.
    Private Const FLASHW_TRAY As Integer = 2 ' Flash the taskbar button.
    Private Const FLASHW_ALL As Integer = 3 ' Flash both the window caption and taskbar button.
    Private Const FLASHW_TIMER As Integer = 4 ' Flash continuously, until the FLASHW_STOP flag is set.
    Private Const FLASHW_TIMERNOFG As Integer = 12 ' Flash continuously until the window comes to the foreground. 

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure FLASHWINFO
        Public cbSize As UInt32
        Public hwnd As IntPtr
        Public dwFlags As UInt32
        Public uCount As UInt32
        Public dwTimeout As UInt32
    End Structure

    <DllImport("user32.dll")> _
    Public Shared Function FlashWindowEx(ByRef pfwi As FLASHWINFO) As Integer
    End Function

    ''' <summary>
    ''' With FLASHW_TIMER the flashing lasts until StopFlashingWindow is called. Before the window
    ''' has been shown its handle is zero.
    ''' </summary>
    Public Shared Sub FlashWindow(ByVal win As Window,
                                  Optional ByVal count As UInt32 = UInt32.MaxValue)
        Dim wih As New WindowInteropHelper(win)

        Dim fInfo As New FLASHWINFO With {
            .hwnd = wih.Handle,
            .dwFlags = FLASHW_TIMER Or FLASHW_ALL,
            .uCount = count,
            .dwTimeout = 0
        }
        ' cbSize has to be the marshalled size: 20 bytes in a 32-bit process, 32 bytes in a 64-bit
        ' one because of padding around hwnd.
        fInfo.cbSize = Convert.ToUInt32(Marshal.SizeOf(fInfo))
        FlashWindowEx(fInfo)
    End Sub

    ''' <summary>
    ''' Only FLASHW_STOP matters here; count and timeout are not used for stopping.
    ''' </summary>
    Public Shared Sub StopFlashingWindow(ByVal win As Window)
        Dim wih As New WindowInteropHelper(win)

        Dim fInfo As New FLASHWINFO With {
            .hwnd = wih.Handle
        }
        fInfo.cbSize = Convert.ToUInt32(Marshal.SizeOf(fInfo))
        fInfo.dwFlags = FLASHW_STOP
        fInfo.uCount = UInt32.MaxValue
        fInfo.dwTimeout = 0

        FlashWindowEx(fInfo)
    End Sub

#End Region
End Class
