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
        ' Whatever the state, the parameter is handed back, so the source takes the parameter's
        ' text.
        Return parameter
    End Function
End Class
