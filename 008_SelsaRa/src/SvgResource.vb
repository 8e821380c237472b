' Turns embedded SVG resources into WPF DrawingImage objects once and exposes them as shared
' properties for the rest of the UI. The property initializers run in declaration order the first
' time any shared member of the class is touched, and each one passes its resource bytes through
' BytesToDrawingImage. If one load throws, the type initializer fails and the class stays unusable
' for the rest of the process.
Imports System.IO
Imports System.Windows.Media

Public Class SvgResource

    Public Shared Property Icons_Configuration As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Configuration)
    Public Shared Property Icons_Reset As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Reset)
    Public Shared Property Icons_Back As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Back)
    Public Shared Property Icons_Zoom_In As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Zoom_In)
    Public Shared Property Icons_Zoom_Out As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Zoom_Out)
    Public Shared Property Icons_Center_Artboard As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Recenter)
    Public Shared Property Icons_Trash As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Trash)
    Public Shared Property Icon_Edit As DrawingImage = BytesToDrawingImage(My.Resources.Icon_Edit)
    Public Shared Property Icon_Lock As DrawingImage = BytesToDrawingImage(My.Resources.Icon_Lock)
    ''' <summary>
    ''' Read by the document paginator's footer for the icon drawn at height 30 on each printed
    ''' page.
    ''' </summary>
    Public Shared Property Icon_DocumentFooter As DrawingImage = BytesToDrawingImage(My.Resources.Footer_1)
    ''' <summary>
    ''' Kept as the raw resource bytes, unlike the others, so no SVG parsing happens for it here.
    ''' </summary>
    Public Shared Property Icon_Document As Byte() = My.Resources.Icon_Report
    Public Shared Property Icons_Save As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Save)
    Public Shared Property Icons_Save_As As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Save_As)
    Public Shared Property Icons_Export_PDF As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Export_PDF)
    Public Shared Property Icons_Export_XML As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Export_XML)
    Public Shared Property Icon_Interactive_Reporter As DrawingImage = BytesToDrawingImage(My.Resources.Icon_Interactive_Reporter)
    Public Shared Property Icons_Restaurer As DrawingImage = BytesToDrawingImage(My.Resources.Icons_Restaurer)
    Public Shared Property Icon_Resaturer_30_70 As DrawingImage = BytesToDrawingImage(My.Resources.Icon_Resaturer_30_70)
    Public Shared Property Icon_Resaturer_70_30 As DrawingImage = BytesToDrawingImage(My.Resources.Icon_Resaturer_70_30)
    Public Shared Property Open_Interactive_Report As DrawingImage = BytesToDrawingImage(My.Resources.Open_Interactive_Report)
    Public Shared Function BytesToDrawingImage(bytes As Byte()) As DrawingImage
        ' The stream wraps the byte array and is disposed as the Using block exits, right after
        ' Load has produced its result.
        Using stream = New MemoryStream(bytes)
            Return Svg2Xaml.SvgReader.Load(stream)
        End Using
    End Function

End Class
