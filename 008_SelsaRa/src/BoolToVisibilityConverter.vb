' Maps a Boolean to a WPF Visibility and a Visibility back to a Boolean, where a converter
' parameter of "!" inverts the mapping in both directions.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BoolToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If CBool(value) = True Then

            ' With no parameter, True shows the element; "!" hides it with Collapsed rather than
            ' Hidden, so it takes no layout space.
            If parameter = "!" Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible

            End If
        Else

            If parameter = "!" Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Visibility.Visible has the underlying value 0, so Visible maps back to True and Hidden
        ' or Collapsed to False; "!" swaps the results.
        If CByte(value) = 0 Then

            If parameter = "!" Then
                Return False
            Else
                Return True
            End If
        Else
            If parameter = "!" Then
                Return True
            Else
                Return False
            End If
        End If
    End Function


End Class
