' STAND-IN for the host CAM program's job: the plain in-memory model that every product's ToolClass
' (HostTool) works on, shared by all of them (one running host per process). Coordinates are held in
' inches and converted at each call from and to the display units or the units the call names.
' Jobs, saved layers and exports are files in one plain text format of the stand-in's own.
Imports System.Globalization
Imports System.IO

Namespace CAMHost
    ''' <summary>One layer's settings; its data are the elements whose Layer is its number.</summary>
    Public Class HostLayer
        Public Name As String = ""
        Public Type As String = ""
        Public Extension As String = ""
        Public Color As Integer
        Public Visible As Boolean = True
        Public Negative As Integer = 0
    End Class

    ''' <summary>A pad, trace, text, polygon or component, with its limits in inches.</summary>
    Public Class HostElement
        Public Kind As String
        Public DCode As Integer
        Public Layer As Integer
        Public X1, Y1, X2, Y2 As Double
        Public RefDes As String = ""
        Public Text As String = ""

        Public ReadOnly Property X As Double
            Get
                Return (X1 + X2) / 2
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return (Y1 + Y2) / 2
            End Get
        End Property

        Public Function Clone() As HostElement
            Return DirectCast(MemberwiseClone(), HostElement)
        End Function

        Public Sub Offset(dx As Double, dy As Double)
            X1 += dx : X2 += dx : Y1 += dy : Y2 += dy
        End Sub

        ''' <summary>True when the limits, widened by margin, touch or overlap the other's.</summary>
        Public Function Overlaps(other As HostElement, margin As Double) As Boolean
            Return X1 - margin <= other.X2 AndAlso other.X1 <= X2 + margin AndAlso
                   Y1 - margin <= other.Y2 AndAlso other.Y1 <= Y2 + margin
        End Function
    End Class

    ''' <summary>The state of the one running host.</summary>
    Public Class HostModel
        ''' <summary>Pad size of a D code that has no custom shape, in inches.</summary>
        Public Const DefaultPadSize As Double = 0.01
        ''' <summary>Width of the view at zoom 1, in inches.</summary>
        Public Const ViewWidth As Double = 10

        Public Shared Layers As New Dictionary(Of Integer, HostLayer)
        Public Shared Elements As New List(Of HostElement)
        Public Shared Selected As New HashSet(Of HostElement)
        Public Shared CurrentLayer As Integer = 1
        Public Shared CurrentDCode As Integer = 10
        Public Shared DCodeSizes As New Dictionary(Of Integer, Double())
        Public Shared TextParameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Shared Units As String = "inch"
        Public Shared Zoom As Double = 1
        Public Shared ViewX, ViewY As Double
        Public Shared RunningMode As String = "Foreground"
        Public Shared Marker As Double() = Nothing
        Public Shared Frame As Double() = Nothing
        Public Shared FrameVisible As Boolean
        Public Shared PolygonsVisible As Boolean = True
        Public Shared TracesVisible As Boolean = True
        Public Shared Criterion As String = "Any"
        Public Shared OnlyCurrentDCode As Boolean
        Public Shared OnlyCurrentLayer As Boolean
        Public Shared FileList As New List(Of String)
        Public Shared CurrentDirectory As String = Directory.GetCurrentDirectory()
        Public Shared JobName As String = ""
        ''' <summary>Palette entries 1 to 15 as 0x00BBGGRR: dark blue, green, dark green, dark red,
        ''' violet, dark yellow, dark grey, light grey, blue, light green, cyan, red, magenta,
        ''' yellow, orange.</summary>
        Public Shared Palette As Long() = {0, &H800000, &HFF00, &H8000, &H80, &H800080, &H8080, &H808080,
            &HC0C0C0, &HFF0000, &H80FF80, &HFFFF00, &HFF, &HFF00FF, &HFFFF, &H80FF}

        Private Shared ReadOnly PerInch As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
            {"inch", 1}, {"mil", 1000}, {"mm", 25.4}, {"cm", 2.54}, {"micron", 25400}}

        ''' <summary>The units' canonical name; units the host does not know are refused.</summary>
        Public Shared Function UnitName(units As String) As String
            If units Is Nothing OrElse Not PerInch.ContainsKey(units) Then Throw New ArgumentException("Unknown units: " & units)
            Return units.ToLowerInvariant()
        End Function

        Public Shared Function ToInch(value As Double, units As String) As Double
            Return value / PerInch(UnitName(If(units, HostModel.Units)))
        End Function

        Public Shared Function FromInch(value As Double, units As String) As Double
            Return value * PerInch(UnitName(If(units, HostModel.Units)))
        End Function

        Public Shared Function Num(value As Double) As String
            Return Math.Round(value, 8).ToString("0.########", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Parses "a, b, ..." or "a b ..." (invariant numbers) into inches.</summary>
        Public Shared Function ParsePoint(text As String, units As String) As Double()
            Return text.Split(New Char() {","c, " "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(s) ToInch(Double.Parse(s, CultureInfo.InvariantCulture), units)).ToArray()
        End Function

        Public Shared Function FormatPoint(x As Double, y As Double, units As String) As String
            Return Num(FromInch(x, units)) & ", " & Num(FromInch(y, units))
        End Function

        ''' <summary>Layer numbers in "1, 3, 5".</summary>
        Public Shared Function ParseLayers(text As String) As List(Of Integer)
            Return text.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Integer.Parse(s.Trim())).ToList()
        End Function

        Public Shared Sub CheckLayer(layerNumber As Integer)
            If layerNumber < 1 Then Throw New ArgumentOutOfRangeException("layerNumber", layerNumber, "No such layer")
        End Sub

        ''' <summary>The layer's settings as stored, or Nothing for a layer never set.</summary>
        Public Shared Function Find(layerNumber As Integer) As HostLayer
            CheckLayer(layerNumber)
            Dim l As HostLayer = Nothing
            Layers.TryGetValue(layerNumber, l)
            Return l
        End Function

        ''' <summary>The palette index a layer never set has: its number, taken round 1 to 15.</summary>
        Public Shared Function DefaultColor(layerNumber As Integer) As Integer
            Return ((layerNumber - 1) Mod 15) + 1
        End Function

        ''' <summary>The layer's settings, created on first use with the colour of its number.</summary>
        Public Shared Function GetLayer(layerNumber As Integer) As HostLayer
            Dim l = Find(layerNumber)
            If l Is Nothing Then
                l = New HostLayer With {.Color = DefaultColor(layerNumber)}
                Layers(layerNumber) = l
            End If
            Return l
        End Function

        Public Shared Function IsVisible(layerNumber As Integer) As Boolean
            Dim l = Find(layerNumber)
            Return l IsNot Nothing AndAlso l.Visible
        End Function

        Public Shared Function OnLayer(layerNumber As Integer) As List(Of HostElement)
            Return Elements.Where(Function(e) e.Layer = layerNumber).ToList()
        End Function

        ''' <summary>A layer is loaded when it holds data, a name or a type.</summary>
        Public Shared Function IsLoaded(layerNumber As Integer) As Boolean
            Dim l = Find(layerNumber)
            Return Elements.Any(Function(e) e.Layer = layerNumber) OrElse (l IsNot Nothing AndAlso (l.Name <> "" OrElse l.Type <> ""))
        End Function

        Public Shared Function HighestLoadedLayer() As Integer
            Return Layers.Keys.Concat(Elements.Select(Function(e) e.Layer)).Where(AddressOf IsLoaded).DefaultIfEmpty(0).Max()
        End Function

        ''' <summary>Shown on screen: its layer is visible and polygons or traces are not hidden.</summary>
        Public Shared Function IsShown(e As HostElement) As Boolean
            Return IsVisible(e.Layer) AndAlso (e.Kind <> "Polygon" OrElse PolygonsVisible) AndAlso (e.Kind <> "Trace" OrElse TracesVisible)
        End Function

        ''' <summary>What a selection command may pick: shown, of the selection criterion, of the
        ''' current D code when only that one is asked for.</summary>
        Public Shared Function IsSelectable(e As HostElement) As Boolean
            Return IsShown(e) AndAlso (Criterion = "Any" OrElse Criterion = e.Kind & "s" OrElse Criterion = e.Kind) AndAlso
                   (Not OnlyCurrentDCode OrElse e.DCode = CurrentDCode)
        End Function

        ''' <summary>Selectable elements in the working area: all visible layers, or only the
        ''' current one.</summary>
        Public Shared Function Candidates() As List(Of HostElement)
            Return Elements.Where(Function(e) IsSelectable(e) AndAlso (Not OnlyCurrentLayer OrElse e.Layer = CurrentLayer)).ToList()
        End Function

        Public Shared Sub ApplySelection(mode As String, picked As IEnumerable(Of HostElement))
            Select Case mode
                Case "New"
                    Selected.Clear()
                    Selected.UnionWith(picked)
                Case "Add"
                    Selected.UnionWith(picked)
                Case "Remove"
                    Selected.ExceptWith(picked)
                Case Else
                    Throw New ArgumentException("Unknown selection mode: " & mode)
            End Select
        End Sub

        ''' <summary>The selected elements, in the order they were drawn.</summary>
        Public Shared Function SelectedInOrder() As List(Of HostElement)
            Return Elements.Where(Function(e) Selected.Contains(e)).ToList()
        End Function

        ''' <summary>Adds copies of the elements on the destination layer.</summary>
        Public Shared Sub CopyToLayer(source As IEnumerable(Of HostElement), destinationLayer As Integer)
            GetLayer(destinationLayer)
            For Each e In source
                Dim c = e.Clone()
                c.Layer = destinationLayer
                Elements.Add(c)
            Next
        End Sub

        Public Shared Sub Remove(victims As IEnumerable(Of HostElement))
            Dim gone As New HashSet(Of HostElement)(victims)
            Elements.RemoveAll(Function(e) gone.Contains(e))
            Selected.ExceptWith(gone)
        End Sub

        Public Shared Function PadSize(dCode As Integer) As Double()
            Dim size As Double() = Nothing
            If DCodeSizes.TryGetValue(dCode, size) Then Return size
            Return {DefaultPadSize, DefaultPadSize}
        End Function

        Public Shared Function NewElement(kind As String, layerNumber As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As HostElement
            GetLayer(layerNumber)
            Dim e As New HostElement With {.Kind = kind, .DCode = CurrentDCode, .Layer = layerNumber,
                .X1 = Math.Min(x1, x2), .Y1 = Math.Min(y1, y2), .X2 = Math.Max(x1, x2), .Y2 = Math.Max(y1, y2)}
            Elements.Add(e)
            Return e
        End Function

        ' ---- Files: "CAMHOST<TAB>type", then "L" lines (a layer) and "E" lines (an element), tab
        ' separated, texts escaped, coordinates in inches; layers numbered 1, 2... unless keepNumbers.

        Public Shared Sub WriteFile(fileName As String, type As String, layerNumbers As IList(Of Integer), Optional keepNumbers As Boolean = False)
            Using w As New StreamWriter(fileName)
                w.WriteLine("CAMHOST" & vbTab & type)
                For i = 0 To layerNumbers.Count - 1
                    Dim n = layerNumbers(i)
                    Dim l = If(Find(n), New HostLayer With {.Color = DefaultColor(n)})
                    Dim number = If(keepNumbers, n, i + 1)
                    w.WriteLine(String.Join(vbTab, "L", number, Esc(l.Name), Esc(l.Type), Esc(l.Extension), l.Color, If(l.Visible, 1, 0), l.Negative))
                    For Each e In OnLayer(n)
                        w.WriteLine(String.Join(vbTab, "E", number, e.Kind, e.DCode, Num(e.X1), Num(e.Y1), Num(e.X2), Num(e.Y2), Esc(e.RefDes), Esc(e.Text)))
                    Next
                Next
            End Using
        End Sub

        ''' <summary>Reads a file written by WriteFile; refuses any other file or another type.</summary>
        Public Shared Function ReadFile(fileName As String, type As String, ByRef layers As Dictionary(Of Integer, HostLayer)) As List(Of HostElement)
            Dim lines = File.ReadAllLines(fileName)
            If lines.Length = 0 OrElse Not lines(0).Equals("CAMHOST" & vbTab & type, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException(fileName & " is not a " & type & " file")
            End If
            layers = New Dictionary(Of Integer, HostLayer)
            Dim found As New List(Of HostElement)
            For Each line In lines.Skip(1)
                Dim f = line.Split(ControlChars.Tab)
                If f(0) = "L" Then
                    layers(CInt(f(1))) = New HostLayer With {.Name = Unesc(f(2)), .Type = Unesc(f(3)), .Extension = Unesc(f(4)),
                        .Color = CInt(f(5)), .Visible = f(6) = "1", .Negative = CInt(f(7))}
                ElseIf f(0) = "E" Then
                    Dim c = f.Skip(4).Take(4).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
                    found.Add(New HostElement With {.Layer = CInt(f(1)), .Kind = f(2), .DCode = CInt(f(3)),
                        .X1 = c(0), .Y1 = c(1), .X2 = c(2), .Y2 = c(3), .RefDes = Unesc(f(8)), .Text = Unesc(f(9))})
                ElseIf line <> "" Then
                    Throw New InvalidDataException(fileName & ": bad line " & line)
                End If
            Next
            Return found
        End Function

        Private Shared Function Esc(s As String) As String
            Return Uri.EscapeDataString(If(s, ""))
        End Function

        Private Shared Function Unesc(s As String) As String
            Return Uri.UnescapeDataString(s)
        End Function
    End Class
End Namespace
