' Turns embedded SVG resource bytes into DrawingImage icons through BytesToDrawingImage. The
' shared property initializers run once, on first use of the class, so a resource that fails to
' load surfaces as a TypeInitializationException.
Imports System.IO
Imports System.Windows.Media
Imports Svg2Xaml

Namespace SmartViewDropList.Models
Public Class SvgResource

    Public Shared Property Icon_Edit As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Edit)

    Public Shared Property Icons_Delete As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Delete)

    Public Shared Property Icons_Import_View As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Import_View)

    Public Shared Property Icons_New_View As DrawingImage = BytesToDrawingImage(My.Resources.Icons_New_View)

    Public Shared Property Icons_Share_Export As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Share_Export)

    Public Shared Function BytesToDrawingImage(bytes As Byte()) As DrawingImage
        ' The stream is disposed once Load returns, so the returned image cannot rely on reading
        ' it later.
        Using stream As New MemoryStream(bytes)
            Return SvgReader.Load(stream)
        End Using
    End Function

End Class
End Namespace
