' Turns a text link into a BitmapImage by downloading it synchronously during conversion,
' returning Nothing for an empty link or on any failure so the view can fall back to its default.
' DownloadWebImage fetches the bytes with a short timeout through a private WebClient subclass,
' and MemoryStreamToImageBitmap decodes them fully before the stream is closed.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Public Class LinkToImageSourceConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim link As String = CStr(value) 'Link

        If String.IsNullOrEmpty(link) Then
            'default logo
            Return Nothing
        Else
            Try
                ' Relative links pass TryCreate too; they reach the download, and if it cannot use
                ' them the exception is caught like any other failure.
                Dim imageUri As Uri = Nothing
                'check if relative or absolute
                If Uri.TryCreate(link, UriKind.RelativeOrAbsolute, imageUri) Then
                    ' Errors from the download or the decode end here and yield Nothing, so a
                    ' broken link never throws into the binding.
                    Try
                        ' The second argument is the download's timeout in milliseconds.
                        Dim newimage As BitmapImage = DownloadWebImage(imageUri, 700)
                        If newimage IsNot Nothing Then Return newimage Else Return Nothing
                    Catch ex As Exception
                        Return Nothing
                    End Try

                Else
                    'default logo
                    Return Nothing
                End If

            Catch
                'default logo
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' This is a one-way converter.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Blocks the calling thread for up to the timeout while waiting for the response and again on
    ''' each read of the body.
    ''' </summary>
    Public Function DownloadWebImage(uri As Uri, timeout As Integer) As BitmapImage
        Dim imageData As Byte() = Nothing
        Dim newImage As BitmapImage = Nothing
        Using wc As New ImageWebClient With {.Timeout = timeout}

            ' These ServicePointManager settings are process-wide, so they also apply to every
            ' later connection the application makes, with TLS 1.2 as the only protocol offered.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            'add heranders; only the encodings that the request decompresses are offered
            wc.Headers(HttpRequestHeader.UserAgent) = "Mozilla/5.0 (Windows NT 10.0; Win64; x64)"
            wc.Headers.Add(HttpRequestHeader.Accept, "*/*")
            wc.Headers.Add(HttpRequestHeader.Referer, "https://www.portal.example/")
            ' This header is paired with AutomaticDecompression in ImageWebClient, so the bytes
            ' returned are already decompressed.
            wc.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip, deflate")

            'download image
            imageData = wc.DownloadData(uri)
        End Using

        'convert image to bitmapimage
        If imageData IsNot Nothing And imageData.Length > 0 Then
            ' The Using disposes the stream right after decoding, which works because the image is
            ' loaded with the OnLoad cache option.
            Using imageStream As New MemoryStream(imageData)
                newImage = MemoryStreamToImageBitmap(imageStream)
            End Using
        End If
        Return newImage
    End Function

    Private Function MemoryStreamToImageBitmap(ByVal stream As Stream) As BitmapImage
        Dim image As New BitmapImage
        image.BeginInit()
        ' OnLoad reads the whole stream during EndInit, so the image no longer needs the stream
        ' afterwards.
        image.CacheOption = BitmapCacheOption.OnLoad
        image.StreamSource = stream
        image.EndInit()
        Return image
    End Function

    ''' <summary>
    ''' A WebClient whose requests time out after Timeout milliseconds and decompress a gzip or
    ''' deflate body.
    ''' </summary>
    Private Class ImageWebClient
        Inherits WebClient

        ''' <summary>
        ''' Milliseconds, used for both the response timeout and the read-write timeout.
        ''' </summary>
        Public Property Timeout As Integer

        Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
            Dim request As WebRequest = MyBase.GetWebRequest(address)
            request.Timeout = Timeout
            Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
            If httpRequest IsNot Nothing Then
                ' ReadWriteTimeout limits reads of the body while Timeout covers getting the
                ' response, so both phases are bounded by the same value.
                httpRequest.ReadWriteTimeout = Timeout
                httpRequest.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            End If
            Return request
        End Function
    End Class
End Class
