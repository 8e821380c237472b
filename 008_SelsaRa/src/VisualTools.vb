' Gathers WPF helpers that search the visual tree up or down for the first element of a given
' type, limit TextBox input to text that parses as a Double, and dock the main window beside
' another process's window. The TextBox handlers are meant for a box's PreviewTextInput,
' DataObject pasting and PreviewKeyDown events, and they share IsTextAllowed as their test.
' ReArrangeWindows first places the other window through WindowsRearrangeUtil, then sizes the main
' window into the rest of the same monitor.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class VisualTools

#Region "Diivers"
    ''' <summary>
    ''' Walks up one parent per recursive call and returns the nearest ancestor of type T, or
    ''' Nothing when the tree runs out. visualChild itself is not tested, but a Run's logical parent
    ''' is.
    ''' </summary>
    Public Shared Function FindParent(Of T As DependencyObject)(ByVal visualChild As DependencyObject) As T

        If visualChild Is Nothing Then Return Nothing

        Dim parent As DependencyObject = visualChild
        ' A Run is not a Visual, so VisualTreeHelper.GetParent would throw on it; its logical
        ' parent is tested first and then used as the starting point instead.
        If TypeOf visualChild Is Documents.Run Then
            Dim textRun As Documents.Run = TryCast(visualChild, Documents.Run)
            If textRun.Parent Is Nothing Then Return Nothing
            parent = textRun.Parent
            If TypeOf parent Is T Then Return TryCast(parent, T)
        End If

        ' Get the parent of the visual object
        Dim nextParent As DependencyObject = VisualTreeHelper.GetParent(parent)

        ' Nothing left to look into
        If nextParent Is Nothing Then Return Nothing

        Dim result As T = TryCast(nextParent, T)
        If result IsNot Nothing Then
            Return result
        Else
            Return FindParent(Of T)(nextParent)
        End If
    End Function
    ''' <summary>
    ''' Searches depth first in child order and tests each child before its own descendants, so a T
    ''' nested deep under child 0 wins over a direct child 1 of type T; parent itself is not tested.
    ''' </summary>
    Public Shared Function FindVisualChild(Of T As DependencyObject)(ByVal parent As DependencyObject) As T
        If parent Is Nothing Then
            Return Nothing
        Else
            Dim i As Integer = 0
            ' With no children lastIndex is -1, so the loop is skipped and Nothing is returned.
            Dim lastIndex As Integer = VisualTreeHelper.GetChildrenCount(parent) - 1
            Do While i <= lastIndex
                Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
                Dim result As T = TryCast(child, T)
                If result IsNot Nothing Then
                    Return result
                Else
                    Dim descendant As T = FindVisualChild(Of T)(child)
                    If descendant IsNot Nothing Then
                        Return descendant
                    End If
                End If
                i += 1
            Loop
            Return Nothing
        End If
    End Function
    Public Shared Sub TxtBoxDoubleFloating_PreviewTextInput(sender As TextBox, e As TextCompositionEventArgs)
        'Prevent input of local format separator for decimals
        If e.Text.Equals(",") Then
            e.Handled = True
            Exit Sub
        End If

        If Not IsTextAllowed(sender, e.Text) Then
            e.Handled = True
        End If
    End Sub
    Public Shared Sub TxtBoxDoubleFloating_Pasting(sender As TextBox, e As DataObjectPastingEventArgs)

        If e.DataObject.GetDataPresent(DataFormats.Text) Then
            Dim text As String = CStr(e.DataObject.GetData(DataFormats.Text))
            Dim parsed As Double
            ' Pasted text is first tested with current-culture parsing at the caret. Only text
            ' that passes both that test and invariant parsing is rewritten; text that passes just
            ' the first is pasted unchanged.
            If Not IsTextAllowed(sender, text) Then
                ' Paste operation is not allowed -> Cancel command.
                e.CancelCommand()
                Exit Sub
            ElseIf Double.TryParse(text, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture(), parsed) Then

                ' The paste is replaced by the parsed number as text, so "1e3" arrives as "1000". A
                ' fragment that is no number alone, such as "-" or ".", is pasted as it is.
                Dim ds As String = parsed

                ' Assigning a new DataObject makes the paste insert this text instead of the
                ' clipboard content.
                Dim newDataObj As New DataObject
                newDataObj.SetData(DataFormats.Text, ds.ToString(System.Globalization.CultureInfo.InvariantCulture()))
                e.DataObject = newDataObj

            End If

        Else
            ' Paste operation is not allowed -> Cancel command.
            e.CancelCommand()
        End If
    End Sub
    Public Shared Sub TxtBoxDoubleFloating_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim myTextBox As TextBox = DirectCast(sender, TextBox)

        ' Marking Tab as handled keeps focus in the box, and Space never reaches the text.
        If e.Key = Key.Space Or e.Key = Key.Tab Then
            e.Handled = True
        End If

        If e.Key = Key.Return Then
            ' Enter pushes the current text to the bound source at once instead of waiting for the
            ' binding's own update trigger.
            Dim bindingExpression = myTextBox.GetBindingExpression(TextBox.TextProperty)
            If bindingExpression IsNot Nothing Then
                bindingExpression.UpdateSource()
            End If
        End If
    End Sub
    Private Shared Function IsTextAllowed(textBox As TextBox, newText As String) As Boolean
        ' The new text is inserted at the caret and parsed with the current culture. With "12" and
        ' the caret at 1, typing "5" tests "152" and is allowed, while "a" tests "1a2" and is
        ' rejected.
        Dim result As String = textBox.Text.Insert(textBox.CaretIndex, newText)
        Dim d As Double = Double.NaN

        Return Double.TryParse(result, d)
    End Function

    Public Shared Sub ReArrangeWindows(ByVal parameter As Object, ByVal parentPid As Integer, ByVal mainWindow As Window)
        Dim arParameter As String
        arParameter = TryCast(parameter, String)


        If Not String.IsNullOrWhiteSpace(arParameter) AndAlso mainWindow IsNot Nothing Then

            ' Check WindowState and set to Normal if Maximized
            If mainWindow.WindowState = WindowState.Maximized Then
                mainWindow.WindowState = WindowState.Normal
            End If

            ' Get current source
            Dim source_xaml = PresentationSource.FromVisual(mainWindow)

            ' M11 and M22 are device pixels per WPF unit, 1.25 at 120 DPI; dividing the pixel
            ' values below by them gives WPF units.
            Dim DPI_xaml_X = source_xaml.CompositionTarget.TransformToDevice.M11
            Dim DPI_xaml_Y = source_xaml.CompositionTarget.TransformToDevice.M22

            Dim screen_Width As Integer
            Dim screen_Height As Integer

            Dim screen_X As Integer
            Dim screen_Y As Integer

            Dim cursorPosition As WindowsRearrangeUtil.IntPoint
            If WindowsRearrangeUtil.GetCursorPos(cursorPosition) Then


                ' The monitor under the cursor is used, and its working area excludes the taskbar.
                Dim cursorScreen = Forms.Screen.FromPoint(New System.Drawing.Point(cursorPosition.X, cursorPosition.Y))
                screen_X = cursorScreen.WorkingArea.X
                screen_Y = cursorScreen.WorkingArea.Y
                screen_Width = cursorScreen.WorkingArea.Width
                screen_Height = cursorScreen.WorkingArea.Height

                Dim camRatio As Double = 0.7
                Dim reportRatio As Double = 0.3

                Select Case arParameter
                    Case "1" ' Left
                        ' Side 1 puts the other window on the right 70 percent, so with a
                        ' 1920-wide area at scale 1.25 it spans 576 to 1920, while this window
                        ' gets Left 0 and Width 460.8. If no window of that process is found,
                        ' RearrangeCAMProduct throws and this window is not moved.
                        WindowsRearrangeUtil.RearrangeCAMProduct(parentPid, camRatio, 1)

                        mainWindow.Left = screen_X / DPI_xaml_X
                        mainWindow.Top = screen_Y / DPI_xaml_Y
                        mainWindow.Width = (screen_Width * reportRatio) / DPI_xaml_X
                        mainWindow.Height = screen_Height / DPI_xaml_Y

                    Case "2" ' right

                        WindowsRearrangeUtil.RearrangeCAMProduct(parentPid, camRatio, 0)

                        ' The other window takes the left 70 percent, so on the same 1920-wide
                        ' area this window starts at pixel 1344, which is Left 1075.2.
                        mainWindow.Left = (screen_X + screen_Width * camRatio) / DPI_xaml_X
                        mainWindow.Top = screen_Y / DPI_xaml_Y
                        mainWindow.Width = (screen_Width * reportRatio) / DPI_xaml_X
                        mainWindow.Height = screen_Height / DPI_xaml_Y

                End Select


                ' Toggling Topmost raises the window above the one just moved without keeping it
                ' on top, and Activate then gives it focus.
                mainWindow.Topmost = True
                mainWindow.Topmost = False
                mainWindow.Activate()
            End If


        End If
    End Sub

#End Region
End Class
