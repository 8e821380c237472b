' STAND-IN for the host CAM program's automation object: D codes, inserting, copying and moving
' data, the marker and footprint commands, over the shared HostModel.
Imports System.Globalization

Namespace CAMHost
    Partial Public Class HostTool

        Public Property CurrentDCode As Integer
            Get
                Return HostModel.CurrentDCode
            End Get
            Set(value As Integer)
                If value < 1 Then Throw New ArgumentOutOfRangeException("value", value, "No such D code")
                HostModel.CurrentDCode = value
            End Set
        End Property

        ''' <summary>The model keeps no D code shapes, only the sizes BuildCustomFromFrame gives.</summary>
        Public WriteOnly Property DCodeShapeAndAngle(dCode As Integer) As String
            Set(value As String)
            End Set
        End Property

        ''' <summary>The stand-in has no crosshair to drag.</summary>
        Public WriteOnly Property CrosshairDragged As Boolean
            Set(value As Boolean)
            End Set
        End Property

        ''' <summary>A pad of the current D code centred on (x, y) on the current layer.</summary>
        Public Sub InsertPadWithUnits(mirrored As Boolean, x As Double, y As Double, units As String)
            Dim cx = HostModel.ToInch(x, units), cy = HostModel.ToInch(y, units)
            Dim size = HostModel.PadSize(HostModel.CurrentDCode)
            HostModel.NewElement("Pad", HostModel.CurrentLayer, cx - size(0) / 2, cy - size(1) / 2, cx + size(0) / 2, cy + size(1) / 2)
        End Sub

        Public Sub InsertPad(mirrored As Boolean, x As Double, y As Double)
            InsertPadWithUnits(mirrored, x, y, Nothing)
        End Sub

        ''' <summary>"Height=h, AspectRatio=a, ..." (display units) for the next InsertText.</summary>
        Public Sub SetTextParameters(settings As String)
            For Each pair In settings.Split(","c)
                Dim kv = pair.Split("="c)
                If kv.Length <> 2 Then Throw New ArgumentException("Bad text parameter: " & pair)
                HostModel.TextParameters(kv(0).Trim()) = kv(1).Trim()
            Next
        End Sub

        ''' <summary>Inserts the text on the current layer with its lower-left corner at the origin,
        ''' each character as wide as high times the aspect ratio; selectIt selects it alone.</summary>
        Public Sub InsertText(text As String, dCode As Integer, selectIt As Boolean)
            Dim height = HostModel.ToInch(TextParameter("Height", 0.1), Nothing)
            Dim lines = text.Split(ControlChars.Lf)
            Dim width = lines.Max(Function(l) l.TrimEnd(ControlChars.Cr).Length) * height * TextParameter("AspectRatio", 1)
            Dim e = HostModel.NewElement("Text", HostModel.CurrentLayer, 0, 0, width, height * lines.Length)
            e.DCode = dCode
            e.Text = text
            If selectIt Then HostModel.ApplySelection("New", {e})
        End Sub

        Private Shared Function TextParameter(key As String, fallback As Double) As Double
            Dim v As String = Nothing
            If Not HostModel.TextParameters.TryGetValue(key, v) Then Return fallback
            Return Double.Parse(v, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A trace of the current D code from (x1, y1), or from the marker, by (dx, dy),
        ''' all in display units.</summary>
        Public Sub InsertTrace(fromCursor As Boolean, x1 As String, y1 As String, dx As String, dy As String)
            Dim start As Double()
            If fromCursor Then
                start = HostModel.Marker
                If start Is Nothing Then Throw New InvalidOperationException("The marker is off")
            Else
                start = HostModel.ParsePoint(x1 & " " & y1, Nothing)
            End If
            Dim delta = HostModel.ParsePoint(dx & " " & dy, Nothing)
            Dim w = HostModel.PadSize(HostModel.CurrentDCode)(0) / 2
            Dim ex = start(0) + delta(0), ey = start(1) + delta(1)
            HostModel.NewElement("Trace", HostModel.CurrentLayer, Math.Min(start(0), ex) - w, Math.Min(start(1), ey) - w, Math.Max(start(0), ex) + w, Math.Max(start(1), ey) + w)
        End Sub

        ''' <summary>Copies the selected data by (dx, dy); the originals stay selected.</summary>
        Public Sub CopySelectedWithUnits(dx As Double, dy As Double, units As String)
            For Each e In HostModel.SelectedInOrder()
                Dim c = e.Clone()
                c.Offset(HostModel.ToInch(dx, units), HostModel.ToInch(dy, units))
                HostModel.Elements.Add(c)
            Next
        End Sub

        Public Sub CopySelected(dx As Double, dy As Double)
            CopySelectedWithUnits(dx, dy, Nothing)
        End Sub

        Public Sub MoveSelectedWithUnits(dx As Double, dy As Double, units As String)
            Dim mx = HostModel.ToInch(dx, units), my = HostModel.ToInch(dy, units)
            For Each e In HostModel.Selected
                e.Offset(mx, my)
            Next
        End Sub

        Public Sub MoveSelected(dx As Double, dy As Double)
            MoveSelectedWithUnits(dx, dy, Nothing)
        End Sub

        ''' <summary>The model keeps no footprint library, so no package is ever unused.</summary>
        Public Sub RemoveUnusedPackages()
        End Sub

        ''' <summary>Turns the selected pads into one component; 0 when the selection is empty or
        ''' holds anything but pads.</summary>
        Public Function ConvertOneFootprintToComponent(refDes As String) As Integer
            Dim pads = HostModel.SelectedInOrder()
            If pads.Count = 0 OrElse pads.Any(Function(p) p.Kind <> "Pad") Then Return 0
            Dim c = HostModel.NewElement("Component", pads(0).Layer, pads.Min(Function(p) p.X1), pads.Min(Function(p) p.Y1), pads.Max(Function(p) p.X2), pads.Max(Function(p) p.Y2))
            c.RefDes = refDes
            c.Text = pads.Count & " pads"
            HostModel.Remove(pads)
            HostModel.ApplySelection("New", {c})
            Return 1
        End Function

        ''' <summary>"Off" or "x, y" in display units.</summary>
        Public Property Marker As String
            Get
                Return GetMarkerWithUnits(Nothing)
            End Get
            Set(value As String)
                SetMarkerWithUnits(value, Nothing)
            End Set
        End Property

        Public Sub SetMarkerWithUnits(xAndY As String, units As String)
            If xAndY = "Off" Then
                HostModel.Marker = Nothing
                Return
            End If
            Dim p = HostModel.ParsePoint(xAndY, units)
            If p.Length <> 2 Then Throw New ArgumentException("Marker must be ""x, y"": " & xAndY)
            HostModel.Marker = p
        End Sub

        Public Function GetMarkerWithUnits(units As String) As String
            If HostModel.Marker Is Nothing Then Return "Off"
            Return HostModel.FormatPoint(HostModel.Marker(0), HostModel.Marker(1), units)
        End Function

        ''' <summary>Copies the selected data onto the destination layer; they stay selected.</summary>
        Public Sub ReplicateSelected(destinationLayer As Integer)
            HostModel.CopyToLayer(HostModel.SelectedInOrder(), destinationLayer)
        End Sub

        ''' <summary>Moves the selected data onto the destination layer and deselects it.</summary>
        Public Sub TransferSelected(destinationLayer As Integer)
            HostModel.GetLayer(destinationLayer)
            For Each e In HostModel.Selected
                e.Layer = destinationLayer
            Next
            HostModel.Selected.Clear()
        End Sub

        ''' <summary>A polygon of the current D code filling the frame, on the current layer.</summary>
        Public Sub InsertFrameSizedPolygon()
            If Not HostModel.FrameVisible Then Throw New InvalidOperationException("No frame is drawn")
            Dim f = HostModel.Frame
            HostModel.NewElement("Polygon", HostModel.CurrentLayer, f(0), f(1), f(2), f(3))
        End Sub

        ''' <summary>Makes a custom pad of the frame's size and removes the frame; 0 when no frame is
        ''' drawn. The pad replaces the current D code, or else takes a new D code: the current one
        ''' when nothing uses it yet, otherwise one past the highest in use.</summary>
        Public Function BuildCustomFromFrame(replaceDCode As Boolean) As Integer
            If Not HostModel.FrameVisible Then Return 0
            Dim f = HostModel.Frame
            Dim used = HostModel.DCodeSizes.Keys.Concat(HostModel.Elements.Select(Function(e) e.DCode))
            Dim dCode = If(replaceDCode OrElse Not used.Contains(HostModel.CurrentDCode), HostModel.CurrentDCode, used.Max() + 1)
            HostModel.DCodeSizes(dCode) = {f(2) - f(0), f(3) - f(1)}
            HostModel.Frame = Nothing
            HostModel.FrameVisible = False
            Return 1
        End Function

        ''' <summary>Nothing runs in the background in the stand-in, so there is nothing to stop.</summary>
        Public Sub CancelUserOperation()
        End Sub

        ''' <summary>Replaces each selected element with one pad over the same area.</summary>
        Public Sub ConvertSelectedToOnePad()
            For Each e In HostModel.Selected
                e.Kind = "Pad"
            Next
        End Sub
    End Class
End Namespace
