' Implements a menu-bar style button: an ItemsControl whose submenu state lives in IsSubmenuOpen.
' Mouse-button releases toggle that state, and losing focus closes it. After the template is
' applied, the button attaches to its host window. It closes the submenu when the window moves,
' deactivates or changes state, and clears focus when a left click lands outside every
' DropDownButton. Hovering a button while another has its submenu open moves focus to it, and the
' incoming button copies the open state during the preview focus event.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

<TemplatePart(Name:=DropDownButton.PART_Popup, Type:=GetType(Primitives.Popup))>
<DefaultEvent("Click")>
Public Class DropDownButton
    Inherits ItemsControl

    Friend Const PART_Popup As String = "PART_Popup"

    Public Shadows Event Click As RoutedEventHandler

    ''' <summary>
    ''' AddOwner reuses the existing HeaderedContentControl header property instead of registering a
    ''' new one.
    ''' </summary>
    Public Shared ReadOnly HeaderProperty As Object = HeaderedContentControl.HeaderProperty.AddOwner(GetType(DropDownButton), New FrameworkPropertyMetadata(Nothing))
    Public Shared ReadOnly IconProperty As Object = DependencyProperty.Register("Icon", GetType(Object), GetType(DropDownButton), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None, AddressOf OnIconPropertyChanged))
    ''' <summary>
    ''' Binds two-way by default, so a binding that changes it writes the value back without needing
    ''' Mode=TwoWay.
    ''' </summary>
    Public Shared ReadOnly IsSubmenuOpenProperty As Object = DependencyProperty.Register("IsSubmenuOpen", GetType(Boolean), GetType(DropDownButton), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSubMenuOpenChanged))


    Private _controlWindow As Window
    Private IsBusy As Boolean = False
    Shared Sub New()
        ' This OverrideMetadata call tells the system that this element wants to provide a style that is different than its base class.
        ' This style is defined in themes\generic.xaml
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DropDownButton), New FrameworkPropertyMetadata(GetType(DropDownButton)))
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Window.GetWindow returns Nothing when the button isn't inside a window; the setter then
        ' attaches no handlers.
        ControlWindow = Window.GetWindow(Me)
    End Sub

    <Bindable(True)>
    Public Shadows Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property

    <Bindable(True)>
    Public Property Icon As Object
        Get
            Return GetValue(IconProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(IconProperty, value)
        End Set
    End Property

    <Bindable(True)>
    <Browsable(False)>
    <Category("Appearance")>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IsSubmenuOpen As Boolean
        Get
            Return CBool(GetValue(IsSubmenuOpenProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSubmenuOpenProperty, value)
        End Set
    End Property

    Private Shared Sub OnSubMenuOpenChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If e.NewValue = False Then
            Console.WriteLine("Closed")
        End If
    End Sub

    Private Shared Sub OnIconPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If e.NewValue IsNot Nothing Then
            ' Only FrameworkElement icons are accepted, because any other value that isn't Nothing
            ' makes this cast throw. Turning off Focusable keeps the icon from taking keyboard
            ' focus.
            CType(e.NewValue, FrameworkElement).Focusable = False
        End If
    End Sub

    Private Property ControlWindow As Window
        Get
            Return _controlWindow
        End Get
        Set(ByVal value As Window)

            ' The old window's handlers are removed before the new window is stored. Reapplying
            ' the template therefore doesn't double the subscriptions or leave an earlier window's
            ' events acting on this button.
            If _controlWindow IsNot Nothing Then
                RemoveHandler _controlWindow.LocationChanged, AddressOf MainWindow_StateChanged
                RemoveHandler _controlWindow.Deactivated, AddressOf MainWindow_StateChanged
                RemoveHandler _controlWindow.StateChanged, AddressOf MainWindow_StateChanged
                RemoveHandler _controlWindow.PreviewMouseLeftButtonUp, AddressOf MainWindow_MouseUp
            End If

            _controlWindow = value

            If _controlWindow IsNot Nothing Then
                AddHandler _controlWindow.LocationChanged, AddressOf MainWindow_StateChanged
                AddHandler _controlWindow.Deactivated, AddressOf MainWindow_StateChanged
                AddHandler _controlWindow.StateChanged, AddressOf MainWindow_StateChanged
                ' The preview event reports left-button releases anywhere in the window, before
                ' other elements can handle them.
                AddHandler _controlWindow.PreviewMouseLeftButtonUp, AddressOf MainWindow_MouseUp
            End If

        End Set
    End Property

    Private Sub MainWindow_MouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        ' OriginalSource is the element actually clicked. When no DropDownButton encloses it,
        ' clearing logical focus in this button's focus scope makes the button lose focus, and
        ' OnLostFocus then closes the submenu.
        If IsSubmenuOpen AndAlso VisualTools.FindParent(Of DropDownButton)(e.OriginalSource) Is Nothing AndAlso IsSubmenuOpen Then
            FocusManager.SetFocusedElement(FocusManager.GetFocusScope(Me), Nothing)
        End If
    End Sub

    Private Sub MainWindow_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs)

    End Sub

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs)
        CloseSubOptions()
    End Sub


#Region "Handling Mouse Methods"

    Protected Overrides Sub OnMouseRightButtonUp(e As Input.MouseButtonEventArgs)
        If Not e.Handled Then

            HandleMouseUp(e)


        End If
        MyBase.OnMouseRightButtonUp(e)
    End Sub

    Protected Overrides Sub OnLostFocus(e As RoutedEventArgs)
        MyBase.OnLostFocus(e)
        ' Losing focus is the main way the submenu closes: the window mouse-up handler and the
        ' hover hand-off both work by moving focus away.
        CloseSubOptions()
        Dim focusedItem = Keyboard.FocusedElement
    End Sub


    Protected Overrides Sub OnMouseLeftButtonUp(e As Input.MouseButtonEventArgs)
        IsBusy = False
        ' Only an unhandled release toggles the submenu, so an inner element that marks the event
        ' handled doesn't also flip it.
        If Not e.Handled Then

            HandleMouseUp(e)
            IsBusy = True
        End If
        MyBase.OnMouseLeftButtonUp(e)
    End Sub

    Protected Overrides Sub OnPreviewGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)


        ' This runs before focus leaves the old button, so that button still holds its open state.
        ' Copying it keeps the menu open as focus slides from one button to the next.
        If e.OldFocus IsNot Nothing AndAlso TypeOf e.OldFocus Is DropDownButton Then
            Dim previousButton As DropDownButton = e.OldFocus
            IsSubmenuOpen = previousButton.IsSubmenuOpen
        End If
        MyBase.OnPreviewGotKeyboardFocus(e)
    End Sub

    Private Sub HandleMouseUp(e As Input.MouseButtonEventArgs)
        ' With no items the submenu is forced closed. Opening takes keyboard and logical focus, so
        ' that a later loss of focus closes it again.
        If HasItems Then
            IsSubmenuOpen = Not IsSubmenuOpen
            If IsSubmenuOpen Then
                Keyboard.Focus(Me)
                Focus()
            End If
        Else
            IsSubmenuOpen = False
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(e As Input.MouseEventArgs)
        Dim focusedElement As IInputElement = Keyboard.FocusedElement
        Dim currentElement As IInputElement = FocusManager.GetFocusedElement(Me)

        If TypeOf focusedElement Is DropDownButton Then

            Dim focusedButton As DropDownButton = CType(focusedElement, DropDownButton)
            If focusedButton Is Me Then

            Else
                ' Focus is taken only when the focused button's submenu is open. The resulting
                ' preview focus event copies the open state here, while the old button closes as
                ' it loses focus.
                If focusedButton.IsSubmenuOpen Then
                    Keyboard.Focus(Me)
                    FocusManager.SetFocusedElement(FocusManager.GetFocusScope(focusedButton), Me)

                End If


            End If

        End If

        MyBase.OnMouseEnter(e)
    End Sub

    Public Sub CloseSubOptions()
        IsSubmenuOpen = False
    End Sub

#End Region

End Class
