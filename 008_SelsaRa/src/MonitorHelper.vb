' Answers two questions about the attached displays through Win32 calls: whether a rectangle
' overlaps any monitor's work area, and where the primary monitor's work area starts. Both public
' queries call EnumDisplayMonitors with a lambda. For each monitor, the lambda fills a MONITORINFO
' through GetMonitorInfo and writes into locals captured from the enclosing method. The
' enumeration runs the callback synchronously, so those locals are final when the call returns.
' MoveToTopLeftOfPrimaryScreen uses the second query to position a WPF window.
Imports System.Runtime.InteropServices
Imports System.Windows
''' <summary>
''' https://stackoverflow.com/questions/22866514/wpf-how-to-check-if-a-window-is-visible-on-primary-screen
''' </summary>
Public Class MonitorHelper

    ''' <summary>
    ''' Sequential layout keeps the four Integers in the order the native RECT expects when it is
    ''' marshaled inside MONITORINFO.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Private Delegate Function MonitorEnumProc(hMonitor As IntPtr, hdcMonitor As IntPtr, lprcMonitor As IntPtr, dwData As IntPtr) As Boolean

    <DllImport("user32.dll")>
    Private Shared Function EnumDisplayMonitors(hdc As IntPtr, lprcClip As IntPtr, lpfnEnum As MonitorEnumProc, dwData As IntPtr) As Boolean
    End Function

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure MONITORINFO
        Public cbSize As Integer
        Public rcMonitor As RECT
        Public rcWork As RECT
        Public dwFlags As Integer
    End Structure

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function GetMonitorInfo(hMonitor As IntPtr, ByRef lpmi As MONITORINFO) As Boolean
    End Function

    Private Const MONITORINFOF_PRIMARY As Integer = 1

    Public Shared Function IsPositionOnAvailableScreen(x As Double, y As Double, w As Double, h As Double) As Boolean
        ' CInt rounds to the nearest whole number and sends halves to the even value, so x = 10.5
        ' gives Left 10.
        Dim windowRect = New RECT() With {.Left = CInt(x), .Top = CInt(y), .Right = CInt(x + w), .Bottom = CInt(y + h)}
        Dim isOnAvailableMonitor = False

        EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero, Function(hMon, hdcMon, lprcMon, dwData)

                                                          Dim info = New MONITORINFO()
                                                          ' GetMonitorInfo needs cbSize set to the structure
                                                          ' size to know which structure it is filling.
                                                          info.cbSize = Marshal.SizeOf(GetType(MONITORINFO))

                                                          If GetMonitorInfo(hMon, info) AndAlso RectsIntersect(info.rcWork, windowRect) Then
                                                              isOnAvailableMonitor = True ' ist irgendein monitor (work)
                                                          End If

                                                          ' Returning True keeps the enumeration going, so
                                                          ' every monitor is checked even after a match.
                                                          Return True
                                                      End Function, IntPtr.Zero)

        Return isOnAvailableMonitor
    End Function

    Public Shared Sub GetPrimaryScreenTopLeft(ByRef left As Double, ByRef top As Double)
        Dim primaryMonitor As RECT = Nothing
        Dim isPrimaryExists = False

        EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero, Function(hMon, hdcMon, lprcMon, dwData)

                                                          Dim info = New MONITORINFO()
                                                          info.cbSize = Marshal.SizeOf(GetType(MONITORINFO))

                                                          If GetMonitorInfo(hMon, info) AndAlso (info.dwFlags And MONITORINFOF_PRIMARY) <> 0 Then
                                                              ' rcWork leaves out areas such as the taskbar, so
                                                              ' the top-left can be non-zero, for example (0, 40)
                                                              ' with a taskbar along the top.
                                                              primaryMonitor = info.rcWork
                                                              isPrimaryExists = True
                                                          End If
                                                          Return True
                                                      End Function, IntPtr.Zero)

        If isPrimaryExists Then
            left = primaryMonitor.Left
            top = primaryMonitor.Top
        Else
            left = 0
            top = 0
        End If

    End Sub

    Private Shared Function RectsIntersect(a As RECT, b As RECT) As Boolean
        ' The comparisons are strict, so rectangles that only share an edge do not intersect: a
        ' work area with Right 1920 and a window with Left 1920 give False.
        Return (a.Left < b.Right) AndAlso (b.Left < a.Right) AndAlso (a.Top < b.Bottom) AndAlso (b.Top < a.Bottom)
    End Function

    Public Shared Sub MoveToTopLeftOfPrimaryScreen(win As Window)
        Dim x As Double = 0
        Dim y As Double = 0

        GetPrimaryScreenTopLeft(x, y)
        win.Left = x
        win.Top = y
    End Sub
End Class
