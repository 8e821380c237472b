' A menu-style item control that can hold child items. An item with children opens or toggles its
' submenu state on hover or mouse release. A leaf item toggles its check mark on release when it
' is checkable. A left-button release also runs the bound command and raises Click, and the
' enabled state follows the command's CanExecute. All state lives in dependency properties
' registered in the shared constructor for the default style's template to read. Hovering closes
' the submenus of sibling items through the parent ItemsControl before this item opens its own.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Windows.Input

<TemplatePart(Name:="PART_Popup", Type:=GetType(Popup))>
<DefaultEvent("Click")>
Public Class OptionItem
    Inherits ItemsControl

    Private Const PART_Popup As String = "PART_Popup"
    ''' <summary>
    ''' These are plain CLR events rather than routed events, so only direct subscribers on this
    ''' item receive them; Click passes along the mouse arguments of the release that caused it.
    ''' </summary>
    Event Click As RoutedEventHandler
    ''' <summary>
    ''' CheckedChange and UnCheckedChange are raised only for checkable items, from
    ''' RaiseIsCheckedChanged, each time IsChecked flips to True or to False respectively.
    ''' </summary>
    Event CheckedChange As EventHandler
    Event UnCheckedChange As EventHandler

    ''' <summary>
    ''' Runs once before the type is first used and fills the shared fields below, which have no
    ''' initializers. Header and CommandParameter reuse the existing WPF properties through AddOwner
    ''' instead of registering new ones. The style key override makes WPF look for a default style
    ''' keyed by OptionItem.
    ''' </summary>
    Shared Sub New()
        HeaderProperty = HeaderedContentControl.HeaderProperty.AddOwner(GetType(OptionItem), New FrameworkPropertyMetadata(Nothing))
        HeaderTemplateProperty = DependencyProperty.Register("HeaderTemplate", GetType(DataTemplate), GetType(OptionItem), New FrameworkPropertyMetadata(Nothing))
        IconProperty = DependencyProperty.Register("Icon", GetType(Object), GetType(OptionItem), New FrameworkPropertyMetadata(Nothing))
        ' Two-way by default, so a two-way binding from the template can write back into it even
        ' though the CLR setter is private.
        IsSubmenuOpenProperty = DependencyProperty.Register("IsSubmenuOpen", GetType(Boolean), GetType(OptionItem), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
        CommandParameterProperty = ButtonBase.CommandParameterProperty.AddOwner(GetType(OptionItem), New FrameworkPropertyMetadata(Nothing))
        ' Changes go to OnCommandChanged, but the enabled state is taken from the command in
        ' UpdateCanExecute, which runs at initialization.
        CommandProperty = DependencyProperty.Register("Command", GetType(ICommand), GetType(OptionItem), New PropertyMetadata(Nothing, AddressOf OnCommandChanged))
        IsCheckableProperty = DependencyProperty.Register("IsCheckable", GetType(Boolean), GetType(OptionItem), New FrameworkPropertyMetadata(False))
        ' Every change to IsChecked goes through OnIsCheckedChanged to raise the check events,
        ' whether it comes from a click, from code or from a binding.
        IsCheckedProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(OptionItem), New PropertyMetadata(False, AddressOf OnIsCheckedChanged))
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(OptionItem), New FrameworkPropertyMetadata(GetType(OptionItem)))
    End Sub

    Public Shared ReadOnly HeaderProperty As Object
    Public Shared ReadOnly HeaderTemplateProperty As Object
    Public Shared ReadOnly IconProperty As Object
    Public Shared ReadOnly IsSubmenuOpenProperty As Object
    Public Shared ReadOnly CommandParameterProperty As Object
    Public Shared ReadOnly CommandProperty As Object
    Public Shared ReadOnly IsCheckableProperty As Object
    Public Shared ReadOnly IsCheckedProperty As DependencyProperty

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Hooks the Command present at initialization time and derives IsEnabled from it; by this
    ''' point, Command and CommandParameter set in markup are already in place.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        UpdateCanExecute()
    End Sub

#End Region

#Region "Dependency Property"

    <Bindable(True)>
    Public Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property

    <Bindable(True)>
    Public Property HeaderTemplate As DataTemplate
        Get
            Return DirectCast(GetValue(HeaderTemplateProperty), DataTemplate)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(HeaderTemplateProperty, value)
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
        Private Set(ByVal value As Boolean)
            SetValue(IsSubmenuOpenProperty, value)
        End Set
    End Property

    <Bindable(True)>
    <Category("Action")>
    <Localizability(LocalizationCategory.NeverLocalize)>
    Public Property CommandParameter As Object
        Get
            Return GetValue(CommandParameterProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(CommandParameterProperty, value)
        End Set
    End Property

    <Bindable(True)>
    <Category("Action")>
    <Localizability(LocalizationCategory.NeverLocalize)>
    Public Property Command As ICommand
        Get
            Return DirectCast(GetValue(CommandProperty), ICommand)
        End Get
        Set(ByVal value As ICommand)
            SetValue(CommandProperty, value)
        End Set
    End Property

    <Bindable(True)>
    <Category("Behavior")>
    Public Property IsCheckable As Boolean
        Get
            Return CBool(GetValue(IsCheckableProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsCheckableProperty, value)
        End Set
    End Property

    <Bindable(True)>
    <Category("Appearance")>
    Public Property IsChecked As Boolean
        Get
            Return CBool(GetValue(IsCheckedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property

    Private Shared Sub OnCommandChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim op As OptionItem = DirectCast(d, OptionItem)
    End Sub

    Private Shared Sub OnIsCheckedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, OptionItem).RaiseIsCheckedChanged()
    End Sub

#End Region
#End Region
#Region "Private"
    Dim _CurrentCommand As ICommand
    ''' <summary>
    ''' A non-checkable item still stores a new IsChecked value but raises neither event. For
    ''' example, with IsCheckable True and IsChecked going from False to True, only CheckedChange is
    ''' raised.
    ''' </summary>
    Private Sub RaiseIsCheckedChanged()
        If IsCheckable Then
            If IsChecked Then
                RaiseEvent CheckedChange(Me, New EventArgs)
            Else
                RaiseEvent UnCheckedChange(Me, New EventArgs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detaches from the previously hooked command before hooking the current one, so repeated
    ''' calls leave a single subscription. A Nothing Command leaves the item enabled; otherwise
    ''' IsEnabled mirrors CanExecute(CommandParameter).
    ''' </summary>
    Private Sub UpdateCanExecute()
        If _CurrentCommand IsNot Nothing Then
            RemoveHandler _CurrentCommand.CanExecuteChanged, AddressOf CurrentCommand_CanExecuteChanged
        End If
        _CurrentCommand = Command

        If _CurrentCommand IsNot Nothing Then
            AddHandler _CurrentCommand.CanExecuteChanged, AddressOf CurrentCommand_CanExecuteChanged
            IsEnabled = _CurrentCommand.CanExecute(CommandParameter)
        Else
            IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the current Command property, not the stored _CurrentCommand, and re-evaluates it with
    ''' the current CommandParameter.
    ''' </summary>
    Private Sub CurrentCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Command Is Nothing Then
            IsEnabled = True
            Return
        Else
            IsEnabled = Command.CanExecute(CommandParameter)
        End If
    End Sub

    Protected Overrides Sub OnVisualChildrenChanged(visualAdded As DependencyObject, visualRemoved As DependencyObject)
        MyBase.OnVisualChildrenChanged(visualAdded, visualRemoved)
    End Sub

    ''' <summary>
    ''' The right button only toggles the submenu or the check mark; it neither runs Command nor
    ''' raises Click, and it leaves e.Handled as it found it.
    ''' </summary>
    Protected Overrides Sub OnMouseRightButtonUp(e As MouseButtonEventArgs)
        If Not e.Handled Then HandleMouseUp(e)
        MyBase.OnMouseRightButtonUp(e)
    End Sub

    Private Sub CloseAll()
    End Sub

    ''' <summary>
    ''' Each OptionItem checks e.Handled first, so marking the release handled makes any enclosing
    ''' OptionItem that sees the same bubbling event skip its own toggling, command and Click.
    ''' </summary>
    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        If Not e.Handled Then
            HandleMouseUp(e)

            ' The order is fixed: state toggle first, then the command, then Click, so command and
            ' Click handlers already see the updated IsChecked.
            If Me.Command IsNot Nothing Then
                Me.Command.Execute(Me.CommandParameter)
            End If
            RaiseEvent Click(Me, e)
            e.Handled = True
        End If
        MyBase.OnMouseLeftButtonUp(e)
    End Sub

    ''' <summary>
    ''' An item with children toggles its submenu state, while a leaf toggles IsChecked only when it
    ''' is checkable and then calls CloseAll. For example, a checkable leaf with IsChecked False
    ''' ends up True.
    ''' </summary>
    Private Sub HandleMouseUp(e As MouseButtonEventArgs)
        If Me.HasItems Then
            Me.IsSubmenuOpen = Not Me.IsSubmenuOpen
        ElseIf Not Me.HasItems And Me.IsCheckable Then
            UpdateCheckItem()
        End If

        If Not Me.HasItems Then
            CloseAll()
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
        MyBase.OnMouseEnter(e)
        MouseEnterHelper()
    End Sub

    ''' <summary>
    ''' Parent is the logical parent, treated as an ItemsControl, and every entry in its Items must
    ''' be a Control or the For Each conversion fails. When this item's submenu is not already open,
    ''' every sibling OptionItem, including this one, is closed first; OpenSubMenu then opens this
    ''' one if it has children.
    ''' </summary>
    Private Sub MouseEnterHelper()
        Dim parentItems As ItemsControl = Me.Parent
        If parentItems IsNot Nothing And Not Me.IsSubmenuOpen Then
            For Each child As Control In parentItems.Items
                If TypeOf child Is OptionItem Then
                    DirectCast(child, OptionItem).CloseSubMenuOpen()
                End If
            Next
        End If
        OpenSubMenu()
    End Sub

    Sub CloseSubMenuOpen()
        Me.IsSubmenuOpen = False
    End Sub

    ''' <summary>
    ''' Leaf items never enter the open state on hover.
    ''' </summary>
    Sub OpenSubMenu()
        If Me.HasItems Then
            Me.IsSubmenuOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Repeats the condition from HandleMouseUp, so it does nothing for items with children or for
    ''' non-checkable items.
    ''' </summary>
    Private Sub UpdateCheckItem()
        If Not Me.HasItems And Me.IsCheckable Then
            Me.IsChecked = Not Me.IsChecked
        End If
    End Sub
#End Region
End Class
