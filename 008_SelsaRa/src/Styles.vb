' Two templated controls whose look comes from default styles keyed by their own types: a spinner
' that exposes a stroke thickness, and a vector image control that recolors a DrawingImage.
' SvgControl copies the Source drawing tree into DrawImage, replacing fills and pen brushes that
' are not transparent with Brush. A change to Brush rebuilds the image from Source again. The
' source tree is only read, and CreateGlyphRun turns text into geometry with a fixed bold Segoe UI
' face.
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class SpinnerProgress
    Inherits Control
    Shared Sub New()
        ' The default thickness is 20.5, and two-way binding is the default, so a template binding
        ' can write back into it.
        StrokeThicknessProperty = DependencyProperty.Register("StrokeThickness", GetType(Double), GetType(SpinnerProgress), New FrameworkPropertyMetadata(20.5, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(SpinnerProgress), New FrameworkPropertyMetadata(GetType(SpinnerProgress)))
    End Sub


    Public Shared ReadOnly StrokeThicknessProperty As Object

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()


    End Sub

    Public Property StrokeThickness As Double
        Get
            Return GetValue(StrokeThicknessProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(StrokeThicknessProperty, value)
        End Set
    End Property

End Class

Public Class SvgControl
    Inherits Control

#Region "Constructors"

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(SvgControl), New FrameworkPropertyMetadata(GetType(SvgControl)))
    End Sub

#End Region

#Region "Methods"

#Region "Public"

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
    End Sub

#End Region

#End Region

#Region "Dependency Property"

    ''' <summary>
    ''' The private setter makes this read-only to callers, and LoadImage is its only writer;
    ''' templates that want the recolored image bind to this property rather than Source.
    ''' </summary>
    Public Shared DrawImageProperty As DependencyProperty =
            DependencyProperty.Register("DrawImage", GetType(DrawingImage), GetType(SvgControl))

    Public Property DrawImage As DrawingImage
        Get
            Return GetValue(DrawImageProperty)
        End Get
        Private Set(value As DrawingImage)
            SetValue(DrawImageProperty, value)
        End Set
    End Property

    Public Shared SourceProperty As DependencyProperty =
            DependencyProperty.Register("Source", GetType(ImageSource), GetType(SvgControl), New PropertyMetadata(Nothing, AddressOf OnSourcePropertyChanged))

    Public Property Source As ImageSource
        Get
            Return GetValue(SourceProperty)
        End Get
        Set(value As ImageSource)
            SetValue(SourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Clearing Source leaves the last DrawImage in place. Source must hold a DrawingImage, because
    ''' the value is converted to the parameter type of LoadImage and other ImageSource kinds fail
    ''' that conversion.
    ''' </summary>
    Private Shared Sub OnSourcePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim svgImageControl As SvgControl = d
        If e.NewValue IsNot Nothing Then
            svgImageControl.LoadImage(e.NewValue)
        End If
    End Sub

    Public Shared ReadOnly BrushProperty As DependencyProperty =
            DependencyProperty.Register("Brush", GetType(Brush), GetType(SvgControl), New PropertyMetadata(Nothing, AddressOf OnStrokeBrushPropertyChanged))

    Public Property Brush As Brush
        Get
            Return GetValue(BrushProperty)
        End Get
        Set(value As Brush)
            SetValue(BrushProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds from the untouched Source, so successive brush changes never compound. Nothing
    ''' happens before the first image has been loaded, or once Source has been cleared.
    ''' </summary>
    Private Shared Sub OnStrokeBrushPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim svgImageControl As SvgControl = d
        If svgImageControl.DrawImage IsNot Nothing AndAlso svgImageControl.Source IsNot Nothing Then
            svgImageControl.LoadImage(svgImageControl.Source)
        End If
    End Sub

#End Region
#Region "Private methods"

    ''' <summary>
    ''' Always replaces DrawImage with a new DrawingImage instance, so bindings to it are notified
    ''' even when the colors come out the same.
    ''' </summary>
    Private Sub LoadImage(ByVal sourceImage As DrawingImage)
        Dim processedDrawing As Drawing = ProcessDrawing(sourceImage.Drawing)

        DrawImage = New DrawingImage(processedDrawing)
    End Sub

    ''' <summary>
    ''' Walks the tree by exact type. A GeometryDrawing is rebuilt with swapped brushes over the
    ''' same geometry. A DrawingGroup is rebuilt with its Transform, ClipGeometry, Opacity and
    ''' recursively processed children. Any other kind of drawing becomes an empty group and so
    ''' drops out of the image.
    ''' </summary>
    Private Function ProcessDrawing(ByVal originDrawing As Drawing) As Drawing
        Dim resultDrawing As Drawing
        If originDrawing.GetType Is GetType(GeometryDrawing) Then
            Dim sourceGeometry As GeometryDrawing = originDrawing
            Dim paintBrush = sourceGeometry.Brush
            Dim strokePen = sourceGeometry.Pen
            ' Transparency is judged by ToString text: a solid fill of #00FFFFFF matches
            ' Brushes.Transparent and stays, while #FF000000 is replaced by Brush. With Brush set
            ' to Nothing, both fill and pen keep their source values, so clearing Brush restores
            ' the original colors.
            If sourceGeometry.Brush IsNot Nothing And Brush IsNot Nothing Then
                If Not Brushes.Transparent.ToString.Equals(sourceGeometry.Brush.ToString) Then
                    paintBrush = Brush
                End If
            End If
            If sourceGeometry.Pen IsNot Nothing And Brush IsNot Nothing Then
                If Not Brushes.Transparent.ToString.Equals(sourceGeometry.Pen.Brush.ToString) Then
                    ' Only Thickness is carried over, so the new pen gets default caps, joins and
                    ' dash style.
                    strokePen = New Pen(Brush, strokePen.Thickness)
                End If
            End If
            resultDrawing = New GeometryDrawing(paintBrush, strokePen, sourceGeometry.Geometry)
        ElseIf originDrawing.GetType Is GetType(DrawingGroup) Then
            Dim sourceGroup As DrawingGroup = originDrawing
            Dim forNewDrawingGroup = New DrawingGroup With {.Children = New DrawingCollection, .Transform = sourceGroup.Transform, .ClipGeometry = sourceGroup.ClipGeometry, .Opacity = sourceGroup.Opacity}
            For Each itemDrawing In sourceGroup.Children
                forNewDrawingGroup.Children.Add(ProcessDrawing(itemDrawing))
            Next
            resultDrawing = forNewDrawingGroup
        Else
            resultDrawing = New DrawingGroup()
        End If

        Return resultDrawing
    End Function

    ''' <summary>
    ''' Typeface takes a comma-separated list of font families. If no glyph face is found, glyphFace
    ''' stays Nothing and reading FontUri throws. The text is laid out from origin 0,0 at an em size
    ''' of 6.2 with simulated bold.
    ''' </summary>
    Private Function CreateGlyphRun(ByVal text As String) As Geometry
        Dim fontFace As New Typeface("Segoe UI, Segoe UI Black")
        Dim glyphFace As GlyphTypeface = Nothing
        fontFace.TryGetGlyphTypeface(glyphFace)

        Return New Glyphs With {.OriginX = 0, .OriginY = 0, .FontUri = glyphFace.FontUri, .FontRenderingEmSize = 6.2, .UnicodeString = text, .StyleSimulations = StyleSimulations.BoldSimulation}.ToGlyphRun.BuildGeometry
    End Function

#End Region
End Class
