' Code-behind for a DropDownButton whose markup is loaded by InitializeComponent. It adds a
' bindable ResizeCommand property, an ICommand that defaults to Nothing, for the markup or a host
' to set.
Imports System.Windows

Partial Public Class ResizeDropDownOption
    Inherits DropDownButton

    Public Shared ReadOnly ResizeCommandProperty As DependencyProperty = DependencyProperty.Register("ResizeCommand", GetType(Input.ICommand),
        GetType(ResizeDropDownOption), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))


    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property ResizeCommand As Input.ICommand
        Get
            Return CType(GetValue(ResizeCommandProperty), Input.ICommand)
        End Get
        Set(value As Input.ICommand)
            SetValue(ResizeCommandProperty, value)
        End Set
    End Property

End Class
