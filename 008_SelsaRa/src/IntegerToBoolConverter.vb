Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Returns True when the bound integer equals the parameter, like a radio button for one option
''' value.
''' </summary>
Public Class IntegerToBoolConverter
    Implements IValueConverter

    Private boundValue As Integer
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        boundValue = CInt(value)

        ' A parameter written in XAML arrives as text, so "2" converts to 2.
        Dim paramInt As Integer = CInt(parameter)

        If boundValue = paramInt Then
            Return True
        Else
            Return False
        End If


    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only the checked button hands its parameter back; an unchecked one leaves the source as
        ' it is.
        Return If(CBool(value), parameter, Binding.DoNothing)
    End Function
End Class
