Imports System.Globalization
Imports System.Windows.Data

'Compare value with parameter, if true, return true, else return false
Public Class StringToBooleanConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns True when the value's text equals the parameter, like a radio button for one string
    ''' option.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim val As String = CStr(value)
        Dim paramStr As String = CStr(parameter)

        If val = paramStr Then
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
