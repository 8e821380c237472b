Imports System.Windows
Imports System.Windows.Controls

Public Class MessageDialog
    Inherits Window

    ''' <summary>
    ''' The passed ContentControl becomes the window's entire content, so it must not already be
    ''' hosted by another parent.
    ''' </summary>
    Public Sub New(ByVal content As ContentControl, ByVal Title As String, Optional ByVal CanResize As Boolean = True)
        Me.Title = Title
        Me.Content = content
        ' IIf returns an Object that is converted to ResizeMode, so only the two listed modes are
        ' ever set; omitting CanResize leaves the dialog resizable.
        Me.ResizeMode = IIf(CanResize, ResizeMode.CanResize, ResizeMode.NoResize)
        ' CenterOwner centres on the application's main window, so Application.Current must exist.
        Me.Owner = Application.Current.MainWindow
        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
        InitializeComponent()
    End Sub

End Class
