' STAND-IN for the host CAM program's automation object: layer settings and layer utilities, over
' the shared HostModel.
Namespace CAMHost
    Partial Public Class HostTool

        Public Property CurrentLayer As Integer
            Get
                Return HostModel.CurrentLayer
            End Get
            Set(value As Integer)
                HostModel.GetLayer(value)
                HostModel.CurrentLayer = value
            End Set
        End Property

        Public Property LayerName(layerNumber As Integer) As String
            Get
                Dim l = HostModel.Find(layerNumber)
                Return If(l Is Nothing, "", l.Name)
            End Get
            Set(value As String)
                HostModel.GetLayer(layerNumber).Name = value
            End Set
        End Property

        Public ReadOnly Property LayerExtension(layerNumber As Integer) As String
            Get
                Dim l = HostModel.Find(layerNumber)
                Return If(l Is Nothing, "", l.Extension)
            End Get
        End Property

        Public Property LayerType(layerNumber As Integer) As String
            Get
                Dim l = HostModel.Find(layerNumber)
                Return If(l Is Nothing, "", l.Type)
            End Get
            Set(value As String)
                HostModel.GetLayer(layerNumber).Type = value
            End Set
        End Property

        ''' <summary>The layer's palette index (1 to 15).</summary>
        Public Property LayerColor(layerNumber As Integer) As Integer
            Get
                Dim l = HostModel.Find(layerNumber)
                Return If(l Is Nothing, HostModel.DefaultColor(layerNumber), l.Color)
            End Get
            Set(value As Integer)
                If value < 1 OrElse value >= HostModel.Palette.Length Then Throw New ArgumentOutOfRangeException("value", value, "No such colour")
                HostModel.GetLayer(layerNumber).Color = value
            End Set
        End Property

        ''' <summary>1 when visible, else 0; a layer never used is not visible.</summary>
        Public Property LayerVisible(layerNumber As Integer) As Integer
            Get
                Return If(HostModel.IsVisible(layerNumber), 1, 0)
            End Get
            Set(value As Integer)
                HostModel.GetLayer(layerNumber).Visible = value <> 0
            End Set
        End Property

        Public Property LayerNegative(layerNumber As Integer) As Integer
            Get
                Dim l = HostModel.Find(layerNumber)
                Return If(l Is Nothing, 0, l.Negative)
            End Get
            Set(value As Integer)
                HostModel.GetLayer(layerNumber).Negative = value
            End Set
        End Property

        ''' <summary>Palette entry as 0x00BBGGRR.</summary>
        Public Property Color(colorIndex As Integer) As Long
            Get
                Return HostModel.Palette(colorIndex)
            End Get
            Set(value As Long)
                HostModel.Palette(colorIndex) = value
            End Set
        End Property

        Public Function GetHighestLoadedLayer() As Integer
            Return HostModel.HighestLoadedLayer()
        End Function

        ''' <summary>Copies the source layer's data onto the destination layer.</summary>
        Public Sub LayerCopy(sourceLayer As Integer, destinationLayer As Integer)
            HostModel.CopyToLayer(HostModel.OnLayer(sourceLayer), destinationLayer)
        End Sub

        ''' <summary>Deletes the layer's data; unless keepName, its name, type and settings too.</summary>
        Public Sub LayerDelete(layerNumber As Integer, what As String, keepName As Boolean)
            If what <> "All" Then Throw New ArgumentException("Unknown delete option: " & what)
            HostModel.CheckLayer(layerNumber)
            HostModel.Remove(HostModel.OnLayer(layerNumber))
            If Not keepName Then HostModel.Layers.Remove(layerNumber)
        End Sub

        Public Sub AllLayersVis(mode As String)
            For n = 1 To HostModel.HighestLoadedLayer()
                Dim l = HostModel.GetLayer(n)
                Select Case mode
                    Case "On" : l.Visible = True
                    Case "Off" : l.Visible = False
                    Case "Toggle" : l.Visible = Not l.Visible
                    Case Else : Throw New ArgumentException("Unknown visibility: " & mode)
                End Select
            Next
        End Sub

        ''' <summary>"1, 3, 5": the layers holding data, or only the visible ones among them.</summary>
        Public Function GetLayersWithData(onlyVisible As Boolean) As String
            Return String.Join(", ", HostModel.Elements.Select(Function(e) e.Layer).Distinct().OrderBy(Function(n) n).
                Where(Function(n) Not onlyVisible OrElse HostModel.IsVisible(n)))
        End Function

        ''' <summary>Keeps on the target layer only the data that overlaps the source layer's.</summary>
        Public Sub IntersectLayers(targetLayer As Integer, sourceLayer As Integer)
            Dim source = HostModel.OnLayer(sourceLayer)
            HostModel.Remove(HostModel.OnLayer(targetLayer).Where(Function(e) Not source.Any(Function(s) e.Overlaps(s, 0))))
        End Sub

        Public Sub LayerSwap(layerA As Integer, layerB As Integer)
            Dim a = HostModel.Find(layerA), b = HostModel.Find(layerB)
            HostModel.Layers.Remove(layerA)
            HostModel.Layers.Remove(layerB)
            If a IsNot Nothing Then HostModel.Layers(layerB) = a
            If b IsNot Nothing Then HostModel.Layers(layerA) = b
            For Each e In HostModel.Elements
                If e.Layer = layerA Then
                    e.Layer = layerB
                ElseIf e.Layer = layerB Then
                    e.Layer = layerA
                End If
            Next
        End Sub

        ''' <summary>Shows the listed layers and hides the others; a "0" in the list shows all.</summary>
        Public Sub MakeOnlyVisibleLayers(layerNumbers As String)
            Dim shown = HostModel.ParseLayers(layerNumbers)
            For Each n In shown.Where(Function(i) i > 0)
                HostModel.GetLayer(n)
            Next
            For Each kv In HostModel.Layers
                kv.Value.Visible = shown.Contains(0) OrElse shown.Contains(kv.Key)
            Next
        End Sub

        ''' <summary>When set, selection commands work on the current layer only.</summary>
        Public Sub OnlyCurrentLayer(flag As Boolean)
            HostModel.OnlyCurrentLayer = flag
        End Sub

        Public Function GetLayerElementCounts(layerNumber As Integer) As String
            HostModel.CheckLayer(layerNumber)
            Return HostModel.OnLayer(layerNumber).Count.ToString()
        End Function

        ''' <summary>The model has no nested elements, so this counts as GetLayerElementCounts.</summary>
        Public Function GetLayerElementCountsEx(layerNumber As Integer) As String
            Return GetLayerElementCounts(layerNumber)
        End Function

        ''' <summary>Moves the loaded layers down onto 1, 2, 3... keeping their order.</summary>
        Public Sub CompactLayers()
            Dim used = LoadedLayers()
            Dim renumber = used.Select(Function(n, i) New KeyValuePair(Of Integer, Integer)(n, i + 1)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
            Dim layers As New Dictionary(Of Integer, HostLayer)
            For Each n In used
                Dim l = HostModel.Find(n)
                If l IsNot Nothing Then layers(renumber(n)) = l
            Next
            HostModel.Layers = layers
            For Each e In HostModel.Elements
                e.Layer = renumber(e.Layer)
            Next
            If renumber.ContainsKey(HostModel.CurrentLayer) Then HostModel.CurrentLayer = renumber(HostModel.CurrentLayer)
        End Sub
    End Class
End Namespace
