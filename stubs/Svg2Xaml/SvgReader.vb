' STAND-IN for the Svg2Xaml library (no package serves it, and an SVG renderer is not rebuilt
' here): Load reads the stream and gives a blank DrawingImage the size of the SVG's width and
' height attributes (16 x 16 when absent), so that the callers' icons can be shown.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml.Linq

Namespace Svg2Xaml
    Public NotInheritable Class SvgReader
        Public Shared Function Load(stream As Stream) As DrawingImage
            Dim root = XDocument.Load(stream).Root
            Dim size = Function(name As String) As Double
                           Dim v As Double
                           Dim a = root.Attribute(name)
                           Return If(a IsNot Nothing AndAlso Double.TryParse(a.Value.Replace("px", ""), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v), v, 16.0)
                       End Function
            Dim area As New RectangleGeometry(New Rect(0, 0, size("width"), size("height")))
            Dim image As New DrawingImage(New GeometryDrawing(Brushes.Transparent, Nothing, area))
            image.Freeze()
            Return image
        End Function
    End Class
End Namespace
