' Code-behind for a drop-down list control that exposes its item source and maximum drop-down
' height as dependency properties and turns user actions into events for the host: select, edit,
' share, delete, new and import. Item rows reach the Raise methods either through the Edit, Share
' and Delete commands or through their click handlers, so both routes behave the same. A delete
' first asks subscribers through ItemDeleteRequested, then removes the item from ItemsSource only
' if CanDelete is true afterwards. Header rows are filtered out by the selection-changed and
' mouse-up handlers, not by RaiseSelectedItem itself.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports CustomWidgets.SmartViewDropList.Commands
Imports CustomWidgets.SmartViewDropList.Models

Namespace SmartViewDropList.Controls
Partial Public Class SmartViewDropDown

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
    DependencyProperty.Register("ItemsSource",
                                GetType(System.Collections.IEnumerable),
                                GetType(SmartViewDropDown),
                                New PropertyMetadata(Nothing))

    ''' <summary>
    ''' The default must be a Double literal, because WPF rejects a metadata default whose type
    ''' differs from the registered property type.
    ''' </summary>
    Public Shared ReadOnly MaxDropDownHeightProperty As DependencyProperty =
    DependencyProperty.Register("MaxDropDownHeight",
                                GetType(Double),
                                GetType(SmartViewDropDown),
                                New PropertyMetadata(250.0))

    Public Event ItemSelected As EventHandler(Of ItemSelectedEventArgs)
    Public Event ItemDeleteRequested As EventHandler(Of ItemDeleteRequestedEventArgs)
    Public Event ItemEditRequested As EventHandler(Of ItemEventArgs)
    Public Event ItemShareRequested As EventHandler(Of ItemEventArgs)
    Public Event ClickNew As RoutedEventHandler
    Public Event ClickImport As RoutedEventHandler

    Public Sub New()

        InitializeComponent()

    End Sub

    Public Property ItemsSource As System.Collections.IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As System.Collections.IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Sub RaiseSelectedItem(obj As Object)
        ' CType throws InvalidCastException when obj is not an IDropDownItem, while Nothing passes
        ' through as a Nothing item.
        RaiseEvent ItemSelected(Me, New ItemSelectedEventArgs(CType(obj, IDropDownItem)))
    End Sub

    Public ReadOnly Property EditCommand As ICommand
        Get
            ' Each read of the property builds a new command instance, and a null parameter is
            ' ignored so that a binding without an item raises nothing.
            Return New ActionCommand(Sub(param)
                                         If param Is Nothing Then Return
                                         RaiseEditRequest(param)
                                     End Sub, Nothing)
        End Get
    End Property

    Public ReadOnly Property ShareCommand As ICommand
        Get
            Return New ActionCommand(Sub(param)
                                         If param Is Nothing Then Return
                                         RaiseShareRequest(param)
                                     End Sub, Nothing)
        End Get
    End Property

    Public ReadOnly Property DeleteCommand As ICommand
        Get
            Return New ActionCommand(Sub(param)
                                         If param Is Nothing Then Return
                                         RaiseDeleteRequest(param)
                                     End Sub, Nothing)
        End Get
    End Property

    Public Sub RaiseDeleteRequest(item As Object)

        ' Give subscribers a chance to approve / cancel the deletion
        Dim evArgs As New ItemDeleteRequestedEventArgs(item)
        ' Subscribers see the same args object, so whatever they leave in CanDelete decides the
        ' removal below.
        RaiseEvent ItemDeleteRequested(Me, evArgs)

        ' If they did not cancel it, remove it from the ItemsSource
        If evArgs.CanDelete Then
            ' If ItemsSource is only an IEnumerable, the event still fires but nothing is removed.
            Dim list = TryCast(ItemsSource, IList)
            If list IsNot Nothing Then
                list.Remove(item)
            End If
        End If

    End Sub

    Public Sub RaiseEditRequest(item As Object)
        RaiseEvent ItemEditRequested(Me, New ItemEventArgs(item))
        ' TryCast yields Nothing for any item that is not a ProjectViewItem, such as a
        ' GlobalViewItem, so ItemSelected then carries a Nothing item.
        Dim projectViewItem = TryCast(item, ProjectViewItem)
        RaiseEvent ItemSelected(Me, New ItemSelectedEventArgs(projectViewItem))
    End Sub

    Public Sub RaiseShareRequest(item As Object)
        RaiseEvent ItemShareRequested(Me, New ItemEventArgs(item))
    End Sub

    Public Property MaxDropDownHeight As Double
        Get
            Return GetValue(MaxDropDownHeightProperty)
        End Get
        Set(value As Double)
            SetValue(MaxDropDownHeightProperty, value)
        End Set
    End Property

    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The sender is cast to ListView, and a selection that is not an IDropDownItem, or is a
        ' header, raises nothing.
        Dim selecteditem As IDropDownItem = TryCast(CType(sender, ListView).SelectedItem, IDropDownItem)
        If selecteditem IsNot Nothing AndAlso Not selecteditem.IsHeader Then
            RaiseEvent ItemSelected(Me, New ItemSelectedEventArgs(selecteditem))
        End If
    End Sub

    Private Sub AddNewBtn_Click(sender As Object, e As RoutedEventArgs)
        ' The button and its args are forwarded as they are, so subscribers receive the button,
        ' not this control, as sender.
        RaiseEvent ClickNew(sender, e)
    End Sub

    ''' <summary>
    ''' OriginalSource is the innermost element hit, and it inherits the row's item as DataContext.
    ''' Clicks outside an item or on a header row raise nothing. Handled stops the event from bubbling past this list.
    ''' </summary>
    Private Sub ContentList_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If TypeOf e.OriginalSource.DataContext Is IDropDownItem AndAlso Not DirectCast(e.OriginalSource.DataContext, IDropDownItem).IsHeader Then
            RaiseSelectedItem(e.OriginalSource.DataContext)
            e.Handled = True
        End If
    End Sub

    Private Sub Edit_Click(sender As Object, e As RoutedEventArgs)
        ' DataContext is read late-bound from the clicked element, which inherits the row's item.
        RaiseEditRequest(sender.DataContext)
    End Sub

    Private Sub Share_Click(sender As Object, e As RoutedEventArgs)
        RaiseShareRequest(sender.DataContext)
    End Sub

    Private Sub Delete_Click(sender As Object, e As RoutedEventArgs)
        RaiseDeleteRequest(sender.DataContext)
    End Sub

    Private Sub ImportBtn_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent ClickImport(sender, e)
    End Sub
End Class
End Namespace
