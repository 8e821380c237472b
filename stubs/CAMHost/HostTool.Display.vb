' STAND-IN for the host CAM program's automation object: the view (units, running mode, frame,
' polygon and trace display, zoom and centre), over the shared HostModel.
Namespace CAMHost
    Partial Public Class HostTool

        ''' <summary>Display units: "inch", "mil", "mm", "cm" or "micron".</summary>
        Public Property Units As String
            Get
                Return HostModel.Units
            End Get
            Set(value As String)
                HostModel.Units = HostModel.UnitName(value)
            End Set
        End Property

        Public Property RunningMode As String
            Get
                Return HostModel.RunningMode
            End Get
            Set(value As String)
                If value <> "Foreground" AndAlso value <> "Background" Then Throw New ArgumentException("Unknown running mode: " & value)
                HostModel.RunningMode = value
            End Set
        End Property

        ''' <summary>Draws the frame "x1, y1, x2, y2" and shows it.</summary>
        Public Sub SetFrameWithUnits(corners As String, units As String)
            Dim c = HostModel.ParsePoint(corners, units)
            If c.Length <> 4 Then Throw New ArgumentException("Frame must be ""x1, y1, x2, y2"": " & corners)
            HostModel.Frame = {Math.Min(c(0), c(2)), Math.Min(c(1), c(3)), Math.Max(c(0), c(2)), Math.Max(c(1), c(3))}
            HostModel.FrameVisible = True
        End Sub

        Public Sub SetFrame(corners As String)
            SetFrameWithUnits(corners, Nothing)
        End Sub

        Public Property FrameVisible As Boolean
            Get
                Return HostModel.FrameVisible
            End Get
            Set(value As Boolean)
                If value AndAlso HostModel.Frame Is Nothing Then Throw New InvalidOperationException("No frame is drawn")
                HostModel.FrameVisible = value
            End Set
        End Property

        Public WriteOnly Property PolygonsVisible As Boolean
            Set(value As Boolean)
                HostModel.PolygonsVisible = value
            End Set
        End Property

        Public WriteOnly Property TracesVisible As Boolean
            Set(value As Boolean)
                HostModel.TracesVisible = value
            End Set
        End Property

        ''' <summary>Centres the view on the region and zooms so that it fills the view.</summary>
        Public Sub ZoomOnRegionWithUnits(x1 As Double, y1 As Double, x2 As Double, y2 As Double, units As String)
            x1 = HostModel.ToInch(x1, units) : x2 = HostModel.ToInch(x2, units)
            y1 = HostModel.ToInch(y1, units) : y2 = HostModel.ToInch(y2, units)
            HostModel.ViewX = (x1 + x2) / 2
            HostModel.ViewY = (y1 + y2) / 2
            Dim size = Math.Max(Math.Abs(x2 - x1), Math.Abs(y2 - y1))
            If size > 0 Then HostModel.Zoom = HostModel.ViewWidth / size
        End Sub

        Public Sub ZoomOnRegion(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            ZoomOnRegionWithUnits(x1, y1, x2, y2, Nothing)
        End Sub

        ''' <summary>Zooms on the data of all layers, or of the visible ones.</summary>
        Public Sub ZoomAll(onlyVisibleLayers As Boolean)
            Dim data = HostModel.Elements.Where(Function(e) Not onlyVisibleLayers OrElse HostModel.IsVisible(e.Layer)).ToList()
            If data.Count = 0 Then Return
            ZoomOnRegionWithUnits(data.Min(Function(e) e.X1), data.Min(Function(e) e.Y1), data.Max(Function(e) e.X2), data.Max(Function(e) e.Y2), "inch")
        End Sub

        Public Property Zoom As String
            Get
                Return HostModel.Num(HostModel.Zoom)
            End Get
            Set(value As String)
                Dim z = Double.Parse(value, Globalization.CultureInfo.InvariantCulture)
                If z <= 0 Then Throw New ArgumentOutOfRangeException("value", value, "Zoom must be positive")
                HostModel.Zoom = z
            End Set
        End Property

        Public Function GetViewCenterWithUnits(units As String) As String
            Return HostModel.FormatPoint(HostModel.ViewX, HostModel.ViewY, units)
        End Function

        Public Sub SetViewCenterWithUnits(xAndY As String, units As String)
            Dim p = HostModel.ParsePoint(xAndY, units)
            If p.Length <> 2 Then Throw New ArgumentException("Centre must be ""x, y"": " & xAndY)
            HostModel.ViewX = p(0)
            HostModel.ViewY = p(1)
        End Sub

        ''' <summary>"x, y" in display units.</summary>
        Public Property ViewCenter As String
            Get
                Return GetViewCenterWithUnits(Nothing)
            End Get
            Set(value As String)
                SetViewCenterWithUnits(value, Nothing)
            End Set
        End Property
    End Class
End Namespace
