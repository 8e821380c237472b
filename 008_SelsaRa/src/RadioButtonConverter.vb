' Links a radio button's IsChecked to a shared value. A button is checked when the value's text
' equals its parameter's text, and checking it writes the parameter back. Unchecking writes
' nothing, so only the newly checked button updates the source.
Option Strict On
Imports System.Globalization
Imports System.Windows.Data

Public Class RadioButtonConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value?.ToString() = parameter?.ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If CBool(value) Then
            Return parameter
        End If

        Return Binding.DoNothing
    End Function
End Class
