Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Media
Imports CAMIntegration
''' <summary>
''' Win32 interop to find another process's top-level window and place it in device pixels.
''' </summary>
Public Class WindowsRearrangeUtil

    Private Declare Function EnumWindows Lib "user32.dll" (lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    Public Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpRect As WindowsRECT) As Boolean
    Private Declare Auto Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
    Private Declare Function ShowWindow Lib "user32.dll" (hWnd As IntPtr, nCmdShow As Integer) As Boolean
    Public Declare Auto Function GetCursorPos Lib "user32.dll" (ByRef lpPoint As IntPoint) As Boolean

    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private Shared ReadOnly HWND_NOTOPMOST As IntPtr = New IntPtr(-2)
    Private Const SWP_SHOWWINDOW As UInteger = 64
    Private Const SW_RESTORE As Integer = 9
    ''' <summary>
    ''' Screen bounds grow by this much on every side. For example, 1920 x 1080 at 0,0 becomes
    ''' -12,-12 with size 1944 x 1104, so a window just past the edge still counts.
    ''' </summary>
    Private Const ScreenTolerance As Integer = 12 'pixels

    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    ''' <summary>
    ''' Field order matches the Win32 RECT. Right and Bottom are edges, not sizes.
    ''' </summary>
    Public Structure WindowsRECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Public Structure IntPoint
        Public X As Integer
        Public Y As Integer
    End Structure


    ' Function to resize the CAMProduct window based on a relative width (0-1) and a screen side selector (0 for right, 1 for left)
    Public Shared Sub RearrangeCAMProduct(ByVal processId As Integer, ByVal widthRatio As Double, ByVal screenSide As Integer)
        ' Validate the width ratio
        If widthRatio <= 0 Or widthRatio > 1 Then
            ' Accepted range is above 0 up to and including 1.
            Throw New Exception("Invalid width ratio. Must be between 0 and 1.")
        End If

        ' Determine the starting percentage based on the screen side selector
        Dim startPercentage As Double = If(screenSide = 1, 1 - widthRatio, 0)

        ' Get the screen area
        Dim cursorPosition As IntPoint
        ' The screen is picked under the mouse cursor. If the position cannot be read, nothing is
        ' moved and no error is raised.
        If GetCursorPos(cursorPosition) Then

            Dim screenOjb = Screen.FromPoint(New System.Drawing.Point(cursorPosition.X, cursorPosition.Y))
            Dim screen_X = screenOjb.WorkingArea.X
            Dim screen_Y = screenOjb.WorkingArea.Y
            Dim screen_Width = screenOjb.WorkingArea.Width
            Dim screen_Height = screenOjb.WorkingArea.Height

            ' screenSide 1 places the window against the right edge of the work area; any other
            ' value places it against the left. For example, width 1920, ratio 0.7 and side 1 give
            ' X 576 and width 1344.
            Dim newX As Integer = Math.Round(screen_X + (screen_Width * startPercentage), MidpointRounding.AwayFromZero)
            Dim newWidth As Integer = Math.Round(screen_Width * widthRatio, MidpointRounding.AwayFromZero)
            Dim newHeight As Integer = screen_Height
            Dim newY As Integer = screen_Y

            ' False, true : pour rentrer dans le focus
            ' True,false : rester topmost

            Dim camWindowHandle As IntPtr
            ' Get the process and its main window handle
            Dim p As Process = Process.GetProcessById(processId)
            ' GetProcessById throws if the process is not running. MainWindowHandle is zero when
            ' the process has no main window.
            camWindowHandle = p.MainWindowHandle

            ' If the handle is zero (this may be the case if the window isn't open yet), try to find it in another way
            If camWindowHandle = IntPtr.Zero Then
                ' Takes the first top-level window owned by the process, visible or not. The
                ' lambda stores the handle through the captured variable.
                EnumWindows(Function(wnd, lParam)

                                Dim windowProcessId As Integer
                                GetWindowThreadProcessId(wnd, windowProcessId)

                                If windowProcessId = processId Then
                                    ' we found the window handle
                                    camWindowHandle = wnd
                                    ' Returning False stops the enumeration at this window.
                                    Return False
                                End If
                                Return True
                            End Function, IntPtr.Zero)

                ' If the handle is still zero, return an error
                If camWindowHandle = IntPtr.Zero Then
                    Throw New Exception("Could not find the main window of the process.")
                End If
            End If

            ' Resize the window
            ShowWindow(camWindowHandle, SW_RESTORE)
            ' Raising to topmost and then dropping the flag leaves the window in front of others
            ' without keeping it pinned.
            SetWindowPos(camWindowHandle, HWND_TOPMOST, newX, newY, newWidth, newHeight, SWP_SHOWWINDOW)
            SetWindowPos(camWindowHandle, HWND_NOTOPMOST, newX, newY, newWidth, newHeight, SWP_SHOWWINDOW)
        End If
    End Sub

    ' Function to set the absolute position of a window
    Public Shared Sub SetCAMProductWindowAbsolutePosition(ByVal processId As Integer, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
        ' Same lookup as RearrangeCAMProduct, but a missing window returns quietly instead of
        ' throwing.
        Dim camWindowHandle As IntPtr
        ' Get the process and its main window handle
        Dim proc As Process = Process.GetProcessById(processId)
        camWindowHandle = proc.MainWindowHandle

        ' If the handle is zero (this may be the case if the window isn't open yet), try to find it in another way
        If camWindowHandle = IntPtr.Zero Then
            EnumWindows(Function(wnd, lParam)

                            Dim windowProcessId As Integer
                            GetWindowThreadProcessId(wnd, windowProcessId)

                            If windowProcessId = processId Then
                                ' we found the window handle
                                camWindowHandle = wnd
                                Return False
                            End If

                            Return True
                        End Function, IntPtr.Zero)
            If camWindowHandle = IntPtr.Zero Then
                Return
            End If
        End If

        ' Set the absolute position (with no impact on Z position)
        ShowWindow(camWindowHandle, SW_RESTORE)
        SetWindowPos(camWindowHandle, HWND_TOPMOST, left, top, width, height, SWP_SHOWWINDOW)
        SetWindowPos(camWindowHandle, HWND_NOTOPMOST, left, top, width, height, SWP_SHOWWINDOW)
    End Sub

    ''' <summary>
    ''' Tests against full screen bounds, not the working area, so overlapping the taskbar still
    ''' counts as on screen. An element with no presentation source yields an empty rectangle at
    ''' 0,0, inside the primary screen, so the result is True.
    ''' </summary>
    Public Shared Function IsFullyOnAvailableScreen(ByVal wpfElement As Media.Visual, ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double) As Boolean
        Dim elementRect As System.Drawing.Rectangle = ConvertWpfToDeviceUnits(wpfElement, New Point(left, top), New Size(width, height))

        ' Check each screen for full enclosure of the element
        For Each screenItem In Forms.Screen.AllScreens

            ' Create an extended screen rectangle
            Dim extendedBounds = screenItem.Bounds
            extendedBounds.Inflate(ScreenTolerance, ScreenTolerance)
            If extendedBounds.Contains(elementRect) Then
                Return True
            End If
        Next

        ' No screen fully contains the element
        Return False
    End Function

    Public Shared Function ConvertWpfToDeviceUnits(ByVal wpfElement As Media.Visual, ByVal wpfPoint As Windows.Point, ByVal wpfSize As Windows.Size) As System.Drawing.Rectangle
        Dim pixelScale = PresentationSource.FromVisual(wpfElement)
        If pixelScale Is Nothing Then
            ' If the element isn't rendered yet, return an empty rectangle
            Return New System.Drawing.Rectangle(0, 0, 0, 0)
        End If


        Dim wpfToDeviceUnits As Windows.Media.Matrix = pixelScale.CompositionTarget.TransformToDevice

        ' Convert the point and size to device units
        Dim deviceCoordinates As Point = wpfToDeviceUnits.Transform(wpfPoint)
        ' The size goes through the same matrix as a point to receive the DPI scale. For example,
        ' 800 x 600 DIP at 1.25 becomes 1000 x 750.
        Dim deviceElementSize As Point = wpfToDeviceUnits.Transform(New Point(wpfSize.Width, wpfSize.Height))

        ' CInt rounds halves to the nearest even integer, so 2.5 becomes 2.
        Return New System.Drawing.Rectangle(CInt(deviceCoordinates.X), CInt(deviceCoordinates.Y), CInt(deviceElementSize.X), CInt(deviceElementSize.Y))
    End Function


End Class
