' Maps a bound value to Collapsed when it is null and to Visible otherwise, so the element also
' gives up its layout space. Binding back to the source throws.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace SmartViewDropList.Converters
Public Class NullToVisibilityConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(value Is Nothing, Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
