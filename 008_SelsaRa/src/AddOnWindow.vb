' Base class for windows that draw their own frame. The constructor installs a WindowChrome
' without the standard frame, binds the minimize, maximize and close system commands to handlers
' here, and builds the rearrange command. Subclasses supply the product id and the save logic, and
' they call RestoreWindowPosition with the saved bounds, which also subscribes to display changes.
' On Closing the window unsubscribes and then calls the subclass's SaveWindowPosition.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Windows.Shell

Public MustInherit Class AddOnWindow
    Inherits Window

    Protected MustOverride ReadOnly Property ProductId As Integer
    Public Property ReArrangeWindowsCommand As RelayCommand(Of String)

    Shared Sub New()
        ' Subclasses inherit this metadata, so unless they override it they also use the default
        ' style keyed by the AddOnWindow type.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(AddOnWindow), New FrameworkPropertyMetadata(GetType(AddOnWindow)))
    End Sub

    Public Sub New()
        InitializeCommands()
        InitializeWindowChrome()
        ReArrangeWindowsCommand = New RelayCommand(Of String)(AddressOf ExecuteReArrangeWindowsCommand, AddressOf CanExecuteReArrangeWindowsCommand)
        AddHandler Closing, AddressOf MainWindow_Closing
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs)
        ' SystemEvents is static and keeps a reference to the handler's window, so removing the
        ' handler here lets a closed window be collected.
        RemoveHandler SystemEvents.DisplaySettingsChanged, AddressOf OnDisplaySettingsChanged
        SaveWindowPosition()
    End Sub

    Protected Sub RestoreWindowPosition(top As Double, left As Double, height As Double, width As Double, wState As WindowState)
        ' A negative top or left is always rejected. So a window saved on a monitor left of or
        ' above the primary one, for example at left -1500, is moved to the primary screen even
        ' when that monitor is present.
        If top >= 0 AndAlso left >= 0 AndAlso MonitorHelper.IsPositionOnAvailableScreen(left, top, width, height) Then
            Me.Top = top
            Me.Left = left
        Else
            MonitorHelper.MoveToTopLeftOfPrimaryScreen(Me)
        End If
        Me.Height = height
        Me.Width = width
        ' Only Maximized is restored, so a window saved as Minimized opens as Normal.
        If wState = WindowState.Maximized Then
            Me.WindowState = wState
        End If
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf OnDisplaySettingsChanged
    End Sub

    Protected MustOverride Sub SaveWindowPosition()

    ''' <summary>
    ''' If the window lies outside every screen after a display change, it is set back to Normal and
    ''' then moved to the primary screen's top left, even if it was maximized.
    ''' </summary>
    Private Sub OnDisplaySettingsChanged(sender As Object, e As EventArgs)
        ' Check if the window fits on the available screens
        If Not MonitorHelper.IsPositionOnAvailableScreen(Left, Top, Width, Height) Then
            ' Window is off-screen, move it to the primary screen
            If WindowState = WindowState.Maximized Then
                Me.WindowState = WindowState.Normal
            End If
            MonitorHelper.MoveToTopLeftOfPrimaryScreen(Me)
        End If
    End Sub

    Private Sub ExecuteReArrangeWindowsCommand(parameter As String)
        Dim currentWindow As Window = Window.GetWindow(Me)
        Call VisualTools.ReArrangeWindows(parameter, Me.ProductId, currentWindow)
    End Sub

    Private Function CanExecuteReArrangeWindowsCommand(arg As Object) As Boolean
        ' A product id of zero or below disables the command, so controls bound to it are greyed
        ' out in such windows.
        If ProductId <= 0 Then Return False
        Return True
    End Function

    Private Sub InitializeWindowChrome()
        ' The caption height of 30 makes the top strip draggable and the 6-pixel borders keep
        ' resizing. With no glass frame and no Aero buttons, the template must draw its own
        ' caption buttons.
        Dim ch As New System.Windows.Shell.WindowChrome With {
            .CaptionHeight = 30,
            .CornerRadius = New CornerRadius(15),
            .GlassFrameThickness = New Thickness(0),
            .NonClientFrameEdges = System.Windows.Shell.NonClientFrameEdges.None,
            .ResizeBorderThickness = New Thickness(6),
            .UseAeroCaptionButtons = False
        }
        WindowChrome.SetWindowChrome(Me, ch)
    End Sub

    Private Sub InitializeCommands()
        ' Without these bindings the routed system commands have no handler, and buttons in the
        ' template that raise them would be disabled.
        Dim minimizeCommand As New CommandBinding(SystemCommands.MinimizeWindowCommand, AddressOf MinimizeCmdExecuted, AddressOf MinimizeCmdCanExecute)
        Dim maximizeCommand As New CommandBinding(SystemCommands.MaximizeWindowCommand, AddressOf MaximizeCmdExecuted, AddressOf MaximizeCmdCanExecute)
        Dim closeCommand As New CommandBinding(SystemCommands.CloseWindowCommand, AddressOf CloseCmdExecuted, AddressOf CloseCmdCanExecute)

        CommandBindings.Add(minimizeCommand)
        CommandBindings.Add(maximizeCommand)
        CommandBindings.Add(closeCommand)
    End Sub

    Private Sub MinimizeCmdExecuted(target As Object, e As Input.ExecutedRoutedEventArgs)
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub MinimizeCmdCanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Public Overridable Sub MaximizeCmdExecuted(target As Object, e As Input.ExecutedRoutedEventArgs)
        Console.WriteLine(Me.WindowState)
        Me.WindowState = If(Me.WindowState = WindowState.Maximized, WindowState.Normal, WindowState.Maximized)
    End Sub

    Private Sub MaximizeCmdCanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Public Overridable Sub CloseCmdExecuted(target As Object, e As Input.ExecutedRoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub CloseCmdCanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

End Class
