' Draws a separator as three parallel rectangles stacked in a panel, each with its own brush
' property. Setting Orientation or Size runs a change callback that passes both current values to
' UpdateSeparator. UpdateSeparator sets the panel's stacking axis perpendicular to the separator
' and resizes the three rectangles together. The brushes have no callbacks and do not affect
' layout.
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class DoubleLineSeparator

#Region "Properties"

    ''' <summary>
    ''' Defaults to Horizontal. WPF runs OrientationPropertyChanged only when the value actually
    ''' changes. A separator whose Orientation and Size are never set therefore never goes through
    ''' UpdateSeparator, and it keeps whatever sizes InitializeComponent gave the rectangles.
    ''' </summary>
    Public Shared ReadOnly OrientationProperty As DependencyProperty =
        DependencyProperty.Register("Orientation", GetType(Orientation), GetType(DoubleLineSeparator),
                                    New PropertyMetadata(Orientation.Horizontal, AddressOf OrientationPropertyChanged))

    Public Property Orientation As Orientation
        Get
            Return GetValue(OrientationProperty)
        End Get
        Set(ByVal value As Orientation)
            SetValue(OrientationProperty, value)
        End Set
    End Property

    Private Shared Sub OrientationPropertyChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim separator As DoubleLineSeparator = CType(d, DoubleLineSeparator)
        Dim o As Orientation = CType(e.NewValue, Orientation)
        ' The new orientation comes from the event arguments because it is the value just set.
        ' Size is read from the control so the relayout uses both current values.
        UpdateSeparator(separator, o, separator.Size)
    End Sub

    ''' <summary>
    ''' This is the thickness of each of the three lines, not of the whole separator. With the
    ''' default 1.0, a horizontal separator is three rows of height 1, so it is 3 units tall.
    ''' </summary>
    Public Shared ReadOnly SizeProperty As DependencyProperty =
        DependencyProperty.Register("Size", GetType(Double), GetType(DoubleLineSeparator),
                                    New PropertyMetadata(1.0, AddressOf SizePropertyChanged))

    Public Property Size As Double
        Get
            Return GetValue(SizeProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(SizeProperty, value)
        End Set
    End Property


    Private Shared Sub SizePropertyChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim separator As DoubleLineSeparator = CType(d, DoubleLineSeparator)
        Dim s As Double = CType(e.NewValue, Double)
        ' This mirrors the orientation callback: the new thickness comes from the event and the
        ' orientation comes from the control.
        UpdateSeparator(separator, separator.Orientation, s)
    End Sub

    ''' <summary>
    ''' The default brush is a single instance in the metadata, so every separator that leaves
    ''' BrushA unset shares the same DarkGray brush. Option None requests no measure, arrange or
    ''' render pass when the brush changes.
    ''' </summary>
    Public Shared ReadOnly BrushAProperty As DependencyProperty =
        DependencyProperty.Register("BrushA", GetType(Brush), GetType(DoubleLineSeparator),
                                    New FrameworkPropertyMetadata(New SolidColorBrush(Colors.DarkGray),
                                                                  FrameworkPropertyMetadataOptions.None))

    Public Property BrushA As Brush
        Get
            Return GetValue(BrushAProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(BrushAProperty, value)
        End Set
    End Property


    Public Shared ReadOnly BrushMiddleProperty As DependencyProperty =
        DependencyProperty.Register("BrushMiddle", GetType(Brush), GetType(DoubleLineSeparator),
                                    New FrameworkPropertyMetadata(New SolidColorBrush(Colors.DarkGray),
                                                                  FrameworkPropertyMetadataOptions.None))

    Public Property BrushMiddle As Brush
        Get
            Return GetValue(BrushMiddleProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(BrushMiddleProperty, value)
        End Set
    End Property


    Public Shared ReadOnly BrushBProperty As DependencyProperty =
        DependencyProperty.Register("BrushB", GetType(Brush), GetType(DoubleLineSeparator),
                                    New FrameworkPropertyMetadata(New SolidColorBrush(Colors.DarkGray),
                                                                  FrameworkPropertyMetadataOptions.None))

    Public Property BrushB As Brush
        Get
            Return GetValue(BrushBProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(BrushBProperty, value)
        End Set
    End Property

#End Region

#Region "Updates"

    ''' <summary>
    ''' Both callbacks go through this method, and because it is Public and Shared it can also
    ''' relayout any separator directly. Horizontal stacks the rectangles vertically, each as wide
    ''' as the panel and newSize tall; Vertical swaps the axes. Example: Vertical with newSize 2 and
    ''' a panel Height of 20 gives three bars side by side, each 2 wide and 20 tall.
    ''' </summary>
    Public Shared Sub UpdateSeparator(
      ByVal separator As DoubleLineSeparator,
      ByVal newOrientation As Orientation,
      ByVal newSize As Double)
        If separator Is Nothing Then Throw New ArgumentNullException("separator")
        Dim panel As StackPanel = separator.Panel
        Dim a As Rectangle = separator.RectangleA
        Dim middle As Rectangle = separator.RectangleMiddle
        Dim b As Rectangle = separator.RectangleB
        Select Case newOrientation
            Case Orientation.Horizontal
                panel.Orientation = Orientation.Vertical
                ' This copies the panel's Width once, at call time. If the panel is resized later,
                ' the rectangles don't follow until UpdateSeparator runs again.
                a.Width = panel.Width
                middle.Width = panel.Width
                b.Width = panel.Width
                a.Height = newSize
                middle.Height = newSize
                b.Height = newSize
                Exit Select
            Case Orientation.Vertical
                panel.Orientation = Orientation.Horizontal
                a.Width = newSize
                middle.Width = newSize
                b.Width = newSize
                a.Height = panel.Height
                middle.Height = panel.Height
                b.Height = panel.Height
                Exit Select
            ' Orientation values other than the two members end up here and leave the panel and
            ' rectangles unchanged.
            Case Else
        End Select
    End Sub

#End Region

#Region "Constructor"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

End Class
