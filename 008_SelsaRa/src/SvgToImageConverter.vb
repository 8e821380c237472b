' Converts SVG content to a DrawingImage through the Svg2Xaml reader, accepting either a file path
' as a string or the raw SVG bytes. Both shared overloads open a stream, load it and close it; a
' failure whose exception has no Source is written to the console and turns into Nothing, while
' any other exception propagates to the caller.
Imports System.Globalization
Imports System.Windows.Data
Imports Svg2Xaml

Public Class SvgToImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A string is treated as a path to an SVG file, not as SVG markup.
        If TypeOf value Is String Then
            Return ConvertToXaml(CStr(value))
        ElseIf TypeOf value Is Byte() Then
            Return ConvertToXaml(CType(value, Byte()))
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    Public Shared Function ConvertToXaml(source As String) As Windows.Media.DrawingImage

        ' Null, empty and whitespace-only paths return Nothing before any file is opened.
        If source Is Nothing OrElse (source IsNot Nothing AndAlso String.IsNullOrEmpty(source.Trim)) Then
            Return Nothing
        End If

        Try
            Using fs = New IO.FileStream(source, IO.FileMode.Open, IO.FileAccess.Read)

                Return SvgReader.Load(fs)

            End Using
        Catch ex As Exception

            If ex.Source Is Nothing Then
                Console.WriteLine("Unable to Convert {0}, {1}", source, ex.Source)
                Return Nothing
            Else
                ' Throw keeps the original stack trace for the exceptions passed on.
                Throw
            End If

        End Try

    End Function

    Public Shared Function ConvertToXaml(bytes As Byte()) As Windows.Media.DrawingImage
        Try
            Using ms = New IO.MemoryStream(bytes)

                Return SvgReader.Load(ms)

            End Using
        Catch ex As Exception

            If ex.Source Is Nothing Then
                Console.WriteLine("Unable to Convert {0}, {1}", bytes, ex.Source)
                Return Nothing
            Else
                Throw
            End If

        End Try

    End Function
End Class
