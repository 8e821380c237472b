' Hosts the smart-view editing form by building a SmartViewFormModel from an optional existing
' item and binding it as DataContext. The model's SaveCompleted is re-raised with this control as
' sender, and a button click raises Cancel.
Imports System.Windows

Partial Public Class NewSmartViewForm
    Inherits System.Windows.Controls.UserControl

    Private viewModel As SmartViewFormModel

    Public Event SaveCompleted(sender As Object, e As SmartViewItem)
    Public Event Cancel As RoutedEventHandler

    Public Sub New(Optional existingItem As SmartViewItem = Nothing)
        InitializeComponent()
        viewModel = New SmartViewFormModel(existingItem)
        ' Without this handler, saves made through the model's SaveCommand would never reach the
        ' control's listeners.
        AddHandler viewModel.SaveCompleted, AddressOf OnSaveCompleted
        DataContext = viewModel
    End Sub

    Private Sub OnSaveCompleted(sender As Object, e As SmartViewItem)

        RaiseEvent SaveCompleted(Me, e)
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent Cancel(Me, e)
    End Sub
End Class
