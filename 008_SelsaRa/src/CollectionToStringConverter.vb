' Joins a collection of strings into one display string for a one-way binding, with ", " as the
' separator unless the converter parameter supplies a non-empty string.
Imports System.Globalization
Imports System.Windows.Data

Public Class CollectionToStringConverter
    Implements IValueConverter

    ''' <summary>
    ''' Default separator; a null, empty or non-string parameter keeps it.
    ''' </summary>
    Private separator As String = ", "

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim returnVal As String = String.Empty
        Dim itemSeparator As String = separator

        ' Check for differnt parameter
        If TypeOf (parameter) Is String AndAlso Not String.IsNullOrEmpty(CStr(parameter)) Then itemSeparator = CStr(parameter)

        ' A List(Of String) or a string array matches here, so ["a","b"] with parameter " | "
        ' gives "a | b"; any other non-null value falls back to ToString, and null yields an empty
        ' string.
        If TypeOf (value) Is IEnumerable(Of String) Then
            Dim stringItems As IEnumerable(Of String) = value
            returnVal = String.Join(itemSeparator, stringItems)
        ElseIf value IsNot Nothing Then
            returnVal = value.ToString
        End If

        Return returnVal
    End Function

    ''' <summary>
    ''' This is a one-way converter.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
