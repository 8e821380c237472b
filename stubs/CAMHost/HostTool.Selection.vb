' STAND-IN for the host CAM program's automation object: selection and its read-back, over the
' shared HostModel. Selection commands pick what is shown (visible layer, polygons and traces not
' hidden) and matches the selection criterion and the D code / current layer restrictions.
Namespace CAMHost
    Partial Public Class HostTool
        Private Shared ReadOnly Criteria As String() = {"Any", "Pads", "Traces", "Arcs", "Text", "Components"}

        Public Property SelectionCriterion As String
            Get
                Return HostModel.Criterion
            End Get
            Set(value As String)
                If Not Criteria.Contains(value) Then Throw New ArgumentException("Unknown selection criterion: " & value)
                HostModel.Criterion = value
            End Set
        End Property

        Private Shared _displayMode As Integer

        Public Property SelectionDisplayMode As Integer
            Get
                Return _displayMode
            End Get
            Set(value As Integer)
                If value < 0 OrElse value > 3 Then Throw New ArgumentOutOfRangeException("value", value, "No such display mode")
                _displayMode = value
            End Set
        End Property

        Public WriteOnly Property OnlyCurrentDCode As Boolean
            Set(value As Boolean)
                HostModel.OnlyCurrentDCode = value
            End Set
        End Property

        ''' <summary>The stand-in has no interactive selection tool to turn on or off.</summary>
        Public Sub SetSelectionToolState(enabled As Boolean)
        End Sub

        Public Sub ClearSelection()
            HostModel.Selected.Clear()
        End Sub

        Public Sub DeleteSelected()
            HostModel.Remove(HostModel.Selected.ToList())
        End Sub

        Public Sub SelectAll()
            HostModel.ApplySelection("New", HostModel.Candidates())
        End Sub

        Public Sub SelectGlobalEx(mode As String)
            HostModel.ApplySelection(mode, HostModel.Candidates())
        End Sub

        Public Sub InvertSelection()
            Dim now = HostModel.Candidates()
            HostModel.ApplySelection("New", now.Where(Function(e) Not HostModel.Selected.Contains(e)).ToList())
        End Sub

        Public Sub SelectLayer(mode As String, layerNumber As Integer)
            HostModel.CheckLayer(layerNumber)
            HostModel.ApplySelection(mode, HostModel.OnLayer(layerNumber).Where(AddressOf HostModel.IsSelectable))
        End Sub

        Public Sub SelectLayers(layerNumbers As String)
            Dim wanted = HostModel.ParseLayers(layerNumbers)
            HostModel.ApplySelection("New", HostModel.Elements.Where(Function(e) wanted.Contains(e.Layer) AndAlso HostModel.IsSelectable(e)))
        End Sub

        ''' <summary>Picks the candidate nearest to the point: distance to its limits, or at endpoints
        ''' only to the nearest corner of its limits.</summary>
        Private Shared Function Closest(x As Double, y As Double, atEndpointOnly As Boolean) As List(Of HostElement)
            Dim found = HostModel.Candidates().OrderBy(Function(e) Math.Pow(Gap(e.X1, e.X2, x, atEndpointOnly), 2) + Math.Pow(Gap(e.Y1, e.Y2, y, atEndpointOnly), 2)).
                ThenBy(Function(e) Math.Pow(e.X - x, 2) + Math.Pow(e.Y - y, 2)).Take(1).ToList()
            Return found
        End Function

        Private Shared Function Gap(low As Double, high As Double, v As Double, atEndpointOnly As Boolean) As Double
            If atEndpointOnly Then Return Math.Min(Math.Abs(low - v), Math.Abs(high - v))
            Return Math.Max(0, Math.Max(low - v, v - high))
        End Function

        Public Sub SelectClosestExWithUnits(mode As String, x As Double, y As Double, atEndpointOnly As Boolean, units As String)
            HostModel.ApplySelection(mode, Closest(HostModel.ToInch(x, units), HostModel.ToInch(y, units), atEndpointOnly))
        End Sub

        Public Sub SelectClosestEx(mode As String, x As Double, y As Double, atEndpointOnly As Boolean)
            SelectClosestExWithUnits(mode, x, y, atEndpointOnly, Nothing)
        End Sub

        ''' <summary>As SelectClosestEx; the stand-in has no cursor to keep.</summary>
        Public Sub SelectClosestExPreserveCursor(mode As String, x As Double, y As Double, atEndpointOnly As Boolean, Optional units As String = Nothing)
            SelectClosestExWithUnits(mode, x, y, atEndpointOnly, units)
        End Sub

        ''' <summary>Points are "x y" lines separated by "\n"; each adds its closest element.</summary>
        Public Sub SelectClosestExFromMultiplePointsAndPreserveCursor(mode As String, points As String, atEndpointOnly As Boolean, Optional units As String = Nothing)
            Dim picked As New List(Of HostElement)
            For Each line In points.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                Dim p = HostModel.ParsePoint(line, units)
                picked.AddRange(Closest(p(0), p(1), atEndpointOnly))
            Next
            HostModel.ApplySelection(mode, picked)
        End Sub

        Public Sub SelectMultipleComponentByRefDes(refDesList As String)
            Dim wanted = refDesList.Split(","c).Select(Function(r) r.Trim()).ToList()
            HostModel.ApplySelection("New", HostModel.Elements.Where(Function(e) e.Kind = "Component" AndAlso wanted.Contains(e.RefDes) AndAlso HostModel.IsShown(e)))
        End Sub

        Public Sub SelectComponentByRef(refDes As String)
            SelectMultipleComponentByRefDes(refDes)
        End Sub

        ''' <summary>Selects the candidates lying wholly inside the frame.</summary>
        Public Sub SelectExWithUnits(mode As String, shape As String, x1 As Double, y1 As Double, x2 As Double, y2 As Double, units As String)
            If shape <> "Frame" Then Throw New ArgumentException("Unknown selection shape: " & shape)
            Dim f As New HostElement With {.X1 = HostModel.ToInch(Math.Min(x1, x2), units), .Y1 = HostModel.ToInch(Math.Min(y1, y2), units),
                                           .X2 = HostModel.ToInch(Math.Max(x1, x2), units), .Y2 = HostModel.ToInch(Math.Max(y1, y2), units)}
            HostModel.ApplySelection(mode, HostModel.Candidates().Where(Function(e) e.X1 >= f.X1 AndAlso e.X2 <= f.X2 AndAlso e.Y1 >= f.Y1 AndAlso e.Y2 <= f.Y2))
        End Sub

        Public Sub SelectEx(mode As String, shape As String, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            SelectExWithUnits(mode, shape, x1, y1, x2, y2, Nothing)
        End Sub

        ''' <summary>Selects the selectable data of the source layer that overlaps (within offset)
        ''' the reference layer's data; returns how many.</summary>
        Public Function SelectByIntersectionWithUnits(referenceLayer As Integer, sourceLayer As Integer, options As Integer, offset As Double, units As String) As Integer
            Dim reference = HostModel.OnLayer(referenceLayer)
            Dim margin = HostModel.ToInch(offset, units)
            HostModel.ApplySelection("New", HostModel.OnLayer(sourceLayer).Where(Function(e) HostModel.IsSelectable(e) AndAlso reference.Any(Function(r) e.Overlaps(r, margin))))
            Return HostModel.Selected.Count
        End Function

        Public Function SelectByIntersection(referenceLayer As Integer, sourceLayer As Integer, options As Integer, offset As Double) As Integer
            Return SelectByIntersectionWithUnits(referenceLayer, sourceLayer, options, offset, Nothing)
        End Function

        Public Function GetSelectionElementCounts() As Integer
            Return HostModel.Selected.Where(AddressOf HostModel.IsShown).Count()
        End Function

        ''' <summary>The selected elements, or when none the shown ones.</summary>
        Public Function CountActive() As Integer
            If HostModel.Selected.Count > 0 Then Return GetSelectionElementCounts()
            Return HostModel.Elements.Where(AddressOf HostModel.IsShown).Count()
        End Function

        ''' <summary>One "layer X Y" line per selected element, CRLF between lines.</summary>
        Public Function GetSelectedElementsCentersWithUnits(units As String) As String
            Return String.Join(vbCrLf, HostModel.SelectedInOrder().Select(Function(e) e.Layer & " " & HostModel.Num(HostModel.FromInch(e.X, units)) & " " & HostModel.Num(HostModel.FromInch(e.Y, units))))
        End Function

        Public Function GetSelectedElementsCenters() As String
            Return GetSelectedElementsCentersWithUnits(Nothing)
        End Function

        ''' <summary>The properties of the shown part of the selection, in display units: a
        ''' "** Type **" header, then for a component its reference designator, then D Code, Center,
        ''' Layer and Limits: (lower-left) (upper-right). Several elements give their count and
        ''' joint limits.</summary>
        Public ReadOnly Property SelectionProperties As String
            Get
                If HostModel.Selected.Count = 0 Then Return "Selection contains no elements"
                Dim shown = HostModel.SelectedInOrder().Where(AddressOf HostModel.IsShown).ToList()
                If shown.Count = 0 Then Return "Visible part of selection contains no elements"
                Dim rows As New List(Of String)
                Dim e = shown(0)
                If shown.Count = 1 Then
                    rows.Add("** " & e.Kind & " **")
                    If e.Kind = "Component" Then rows.Add(e.RefDes & ", " & e.Text)
                    rows.Add("D Code: " & e.DCode)
                    rows.Add("Center: " & Coord(e.X) & " " & Coord(e.Y))
                Else
                    rows.Add("** " & shown.Count & " Elements **")
                End If
                If shown.All(Function(s) s.Layer = e.Layer) Then rows.Add("Layer: " & e.Layer & " " & HostModel.GetLayer(e.Layer).Name)
                rows.Add("Limits: (" & Coord(shown.Min(Function(s) s.X1)) & " " & Coord(shown.Min(Function(s) s.Y1)) & ") (" &
                         Coord(shown.Max(Function(s) s.X2)) & " " & Coord(shown.Max(Function(s) s.Y2)) & ")")
                Return String.Join(vbCrLf, rows)
            End Get
        End Property

        Private Shared Function Coord(inches As Double) As String
            Return HostModel.Num(HostModel.FromInch(inches, Nothing))
        End Function
    End Class
End Namespace
