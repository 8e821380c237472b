' J3-J10 and the error paths the wrappers rest on, through CAMObject.GetInstance as the add-ons
' join the host: ./test.sh runs this assembly as a child of the host stand-in's launcher. All tests
' share the one host, so they sit in one class (run one after another), and each starts by loading
' an empty job.
Public Class HostJobsTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this runs before every test.
    ''' Whatever the shared host still holds from the previous test is cleared only by the
    ''' constructor below.
    ''' </summary>
    Private ReadOnly o As CAMObject = CAMObject.GetInstance()
    ''' <summary>
    ''' The "N" format gives a GUID with no hyphens, so each test has its own folder. The folder is
    ''' not made here: Temp creates it on demand and Dispose removes it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "camintegration-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Units, selection criteria, the current-D-code and current-layer limits, and polygon
    ''' visibility are set explicitly here, so each test starts from the same values whatever the
    ''' previous test changed. J7 sets Text criteria and J10 sets mm and hides polygons.
    ''' </summary>
    Public Sub New()
        ' Empty.job is read from the folder of the test assembly, so it has to sit beside the
        ' built assembly.
        CAMFile.LoadJob(o, Path.Combine(Path.GetDirectoryName(GetType(HostJobsTests).Assembly.Location), "Empty.job"))
        Display.SetUnits(o, "inch")
        Selection.SetSelectionCriteria(o, Selection.SelectionCriteria.Any)
        Selection.SelectOnlyCurrentDCode(o, False)
        Layer.OnlyCurrentLayer(o, False)
        Display.SetPolygonsVisibility(o, True)
    End Sub

    ''' <summary>
    ''' The existence check covers tests that never called Temp. The recursive delete also removes
    ''' subfolders such as the one made for "copy/board.job".
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' A name may hold subfolders ("copy/board.job"), and their parent folder is created here; the
    ''' file itself is left for the host to write.
    ''' </summary>
    Private Function Temp(name As String) As String
        Dim file = Path.Combine(dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Return file
    End Function

    ''' <summary>
    ''' Each layer becomes its fields joined by spaces and the layers are joined by "|", so J3 can
    ''' compare a whole layer list before and after a save as one string.
    ''' </summary>
    Private Shared Function Describe(layers As List(Of LayerModel)) As String
        Return String.Join("|", layers.Select(Function(l) String.Join(" ", l.Number, l.Name, l.Type, l.Extension, l.Color, l.ColorHex, l.Visible, l.Polarity)))
    End Function

    ''' <summary>
    ''' InsertPad has no layer argument and the pad lands on the current layer, as J8 reads back
    ''' layer 2, so the layer is made current first. The inch default matches the display units set
    ''' in the constructor.
    ''' </summary>
    Private Sub Pad(layerNumber As Integer, x As Double, y As Double, Optional units As String = "inch")
        Layer.SetCurrent(o, layerNumber)
        Tool.InsertPad(o, 10, x, y, 0, 0, units)
    End Sub

    <Fact>
    Public Sub J3_SavedJobLoadsBackItsLayersAndMovesTheCurrentDirectory()
        Layer.SetName(o, 1, "Top")
        Layer.SetTypeName(o, 1, "CPU")
        Layer.SetColor(o, 1, 12)
        Pad(1, 1, 2)
        Layer.SetName(o, 3, "Outline")
        Layer.SetVisibility(o, 3, False)
        Dim job = Temp("board.job")
        CAMFile.SaveJob(o, job, True)
        Dim saved = Describe(Layer.GetLayerList(o))
        ' The second save passes False and goes to a subfolder. The current directory must stay
        ' where the first save, with True, put it.
        CAMFile.SaveJob(o, Temp("copy/board.job"), False)
        Assert.Equal(Path.GetDirectoryName(job), CAMFile.GetCurrentDirectory(o))

        ' Delete with True removes the layers outright, so the highest loaded layer falls to 0. J5
        ' shows that Delete with False keeps the name and clears only the data.
        Layer.Delete(o, 1, True)
        Layer.Delete(o, 3, True)
        Assert.Equal(0, Layer.GetHighestLoadedLayer(o))

        CAMFile.LoadJob(o, job)
        Assert.Equal(saved, Describe(Layer.GetLayerList(o)))
        Assert.Equal(1, Layer.GetElementCount(o, 1))
        ' The job name is the file name without its extension: "board.job" gives "board".
        Assert.Equal("board", CAMFile.GetJobName(o))
        Assert.True(CAMFile.ExportPackagesODB(o, Temp("board.odb")))
    End Sub

    <Fact>
    Public Sub J3_ExportedLayerImportsOntoAnotherAndSavedLayersComeBackInPlace()
        Pad(3, 1, 1)
        Pad(3, 2, 1)
        Layer.SetVisibility(o, 3, False)
        Dim gerber = Temp("board.gtl")
        CAMFile.ExportLayer(o, 3, gerber, "Gerber")
        ' Exporting a layer must not change its visibility: layer 3 is still hidden.
        Assert.False(Layer.IsVisible(o, 3))
        CAMFile.ImportGerberFile(o, gerber, 4)
        Assert.Equal(2, Layer.GetElementCount(o, 4))
        ' J10 sets Foreground again at its end, so the later tests on the shared host see this
        ' mode.
        Assert.Equal("Foreground", Display.GetRunningMode(o))

        ' The connector's export and restore of its two component layers.
        Layer.SetName(o, 3, "TopComponents")
        Layer.SetName(o, 4, "BottomComponents")
        Dim saved = Temp("ComponentLayer.bin")
        CAMFile.SaveLayer(o, saved, "3, 4")
        Layer.Delete(o, 3, False)
        Layer.Delete(o, 4, False)
        ' The saved pair comes back starting at layer 3: layer 3 gets its two pads, and layer 4
        ' gets the two imported from the Gerber file.
        CAMFile.ImportJob(o, 3, saved, True)
        Assert.Equal({2, 2}, {Layer.GetElementCount(o, 3), Layer.GetElementCount(o, 4)})
        Assert.Equal("BottomComponents", Layer.GetName(o, 4))
    End Sub

    <Fact>
    Public Sub J4_LayerListShowsWhatWasSet()
        Layer.SetName(o, 1, "Top Copper")
        Layer.SetTypeName(o, 1, "CPU")
        Layer.SetColor(o, 1, CInt(Layer.Color.Red))
        Layer.SetPolarity(o, 1, 1)
        Layer.SetName(o, 2, "Top Mask")
        Layer.SetVisibility(o, 2, False)
        Layer.SetName(o, 3, "Drills")

        Dim list = Layer.GetLayerList(o)
        Assert.Equal({"Top Copper", "Top Mask", "Drills"}, list.Select(Function(l) l.Name))
        Assert.Equal("CPU", list(0).Type)
        Assert.Equal("#FF0000", list(0).ColorHex)
        Assert.Equal(LayerPolarity.Negative, list(0).Polarity)
        Assert.False(list(1).Visible)
        ' Layer 2 was hidden, so only layers 1 and 3 are listed, in the comma-and-space form.
        Assert.Equal("1, 3", Layer.GetVisibleLayers(o))

        ' The constructor's reset sets no palette colour, so entry 12 is read here and put back at
        ' the end by hand.
        Dim before = Layer.GetHexColor(o, 12)
        Layer.SetHexColor(o, 12, "#204080")
        ' Hex 20, 40 and 80 are 32, 64 and 128.
        Assert.Equal({32, 64, 128}, Layer.GetRGBColor(o, 12))
        Assert.Equal("#204080", Layer.GetColorLayerPalette(o)(12))
        Layer.SetHexColor(o, 12, before)
    End Sub

    <Fact>
    Public Sub J5_LayerUtilitiesMoveAndFindData()
        Layer.SetName(o, 1, "Mask")
        Layer.SetTypeName(o, 1, "MSU")
        Pad(1, 0, 0)
        Layer.SetName(o, 4, "Paste")
        Pad(4, 1, 0)
        Pad(4, 2, 0)

        ' Copying adds layer 1's one pad to layer 4's two, giving 3.
        Layer.Copy(o, 1, 4)
        Assert.Equal(3, Layer.GetElementCount(o, 4))
        ' After the swap the MSU-typed Mask sits at 4 and Paste at 1, which the next two lookups
        ' read back.
        Layer.Swap(o, 1, 4)
        Assert.Equal(4, Layer.GetTopSMLayerNumber(o))
        Assert.Equal(1, Layer.GetLayerNumberByName(o, "Paste"))
        Assert.Equal("1, 4", Layer.GetLayersWithData(o, False))

        ' This overload takes an array of numbers; J7 passes the same kind of list as a string.
        Layer.MakeOnlyVisible(o, {4})
        Assert.Equal("4", Layer.GetVisibleLayers(o))
        Layer.Delete(o, 4, False)
        Assert.Equal("Mask", Layer.GetName(o, 4))
        Assert.Equal(0, Layer.GetElementCount(o, 4))

        Layer.CompactLayers(o)
        Assert.Equal({"Paste", "Mask"}, Layer.GetLayerList(o).Select(Function(l) l.Name))
        ' A restored layer comes back with an empty name, type SIG and hidden.
        Layer.RestoreLayer(o, 1)
        Assert.Equal({"", "SIG", "False"}, {Layer.GetName(o, 1), Layer.GetTypeName(o, 1), Layer.IsVisible(o, 1).ToString()})
    End Sub

    <Fact>
    Public Sub J6_CatalogueFindsLayersByKeyTypeExtensionAndLikeness()
        Assert.Equal("MSU", LayerCatalog.FindByKeyName("TopSolderMask").LayerType)
        Assert.Equal("BottomSilkScreen", LayerCatalog.FindByType("SKL").KeyName)
        Assert.Equal("PlatedDrills", LayerCatalog.FindByExtension("txt").KeyName)
        Assert.Equal("TopSilkScreen", LayerCatalog.FindBestMatch("top overlay").KeyName)
        Assert.Equal("BottomSolderMask", LayerCatalog.FindBestMatch("Botom Solder Msk").KeyName)
        Assert.Equal("TopSolderPaste", LayerCatalog.FindBestMatches("Top Paste", 2).First().KeyName)
        Assert.Equal({"SPU", "SPL"}, {LayerCatalog.FindByKeyName(Layer.Names.TopSolderPaste).LayerType, LayerCatalog.FindByKeyName(Layer.Names.BottomSolderPaste).LayerType})
        Assert.Contains(LayerCatalog.FindBySide(Layer.Side.Top), Function(d) d.KeyName = "BoardOutline")
        ' The Top results include BoardOutline but no entry whose side is Bottom.
        Assert.DoesNotContain(LayerCatalog.FindBySide(Layer.Side.Top), Function(d) d.Side = Layer.Side.Bottom)
    End Sub

    <Fact>
    Public Sub J7_SelectionPicksByLayerFrameClosestAndIntersection()
        Pad(1, 0, 0)
        Pad(1, 1, 0)
        Pad(1, 2, 0)
        Pad(2, 5, 5)
        Pad(3, 1, 0)
        ' Layer 3's pad at (1, 0) is hidden, so the frame selection below catches only layer 1's
        ' pads at (0, 0) and (1, 0).
        Layer.MakeOnlyVisible(o, "1, 2")

        Selection.SelectLayer(o, 1, Selection.SelectionOperation.NewAdd)
        Assert.Equal(3, Selection.GetSelectedElementCounts(o))
        Selection.SelectEX(o, "New", -0.5, -0.5, 1.5, 0.5, "inch")
        Assert.Equal(2, Selection.GetSelectedElementCounts(o))
        Selection.InvertSelection(o)
        ' Inverting picks the visible elements not selected: (2, 0) on layer 1 and (5, 5) on layer
        ' 2. Each line reads as layer, x, y.
        Assert.Equal("1 2 0" & vbCrLf & "2 5 5", Selection.GetElementSelectedCenter(o, "inch"))

        Layer.SetVisibility(o, 3, True)
        Assert.Equal(3, Selection.SelectByIntersection(o, 1, 3, 1, "inch"))
        Assert.Equal(2, Selection.SelectByIntersectionRegion(o, 1, -0.5, -0.5, 1.5, 0.5, "inch"))
        Assert.Equal(3, Layer.GetHighestLoadedLayer(o))
        ' The last Pad call made layer 3 current, yet layer 1 is expected here after the selection
        ' calls.
        Assert.Equal(1, Layer.GetCurrent(o))

        ' With the criteria set to Text, selecting a layer that holds only pads selects nothing.
        Selection.SetSelectionCriteria(o, Selection.SelectionCriteria.Text)
        Selection.SelectLayer(o, 1, "New")
        Assert.False(Selection.HasSomethingSelected(o))
    End Sub

    <Fact>
    Public Sub J8_SelectedPadReadsBackItsCentreDCodeLayerAndLimits()
        Layer.SetCurrent(o, 2)
        ' 25.4 and 50.8 mm are (1, 2) inch, so the click at (25, 51) mm is far nearer this pad
        ' than the one at (3, 3) inch.
        Tool.InsertPad(o, 11, 25.4, 50.8, 0, 0, "mm")
        Pad(2, 3, 3)

        Selection.SelectClosest(o, "New", 25, 51, False, "mm")
        Dim p = Selection.ExtractPropertiesFromSelected(o, "mm")
        Assert.Equal({"Pad", "25.40000000", "50.80000000", "11", "2"}, {p.Type, p.CenterX, p.CenterY, p.DCode, p.Layer})
        ' The limits lie 0.127 mm (0.005 inch) either side of the centre, with X1 and Y1 as the
        ' larger corner.
        Assert.Equal({"25.52700000", "50.92700000", "25.27300000", "50.67300000"}, {p.X1, p.Y1, p.X2, p.Y2})
        ' The tuple is x, y and layer; (1, 2) inch is (1000, 2000) mil.
        Assert.Equal(Tuple.Create("1000.00000000", "2000.00000000", 2), Selection.GetXYDataOfSelectedElements(o, "mil").Single())

        Selection.SelectAll(o)
        p = Selection.ExtractPropertiesFromSelected(o, "inch")
        Assert.Equal(2, Selection.GetSelectedElementCounts(o))
        ' The centres (1, 2) and (3, 3) inch give (2, 2.5).
        Assert.Equal({2.0, 2.5}, {Double.Parse(p.CenterX), Double.Parse(p.CenterY)})
    End Sub

    <Fact>
    Public Sub J8_EndpointOnlySelectionPicksByTheEnds()
        Pad(1, 1, 0.3)
        Tool.InsertTrace(o, False, "0", "0", "2", "0")
        ' The click at (1, 0) lies on the middle of the trace. Counting only its ends at (0, 0)
        ' and (2, 0), which are 1 inch away, the pad 0.3 inch away is closer.
        Selection.SelectClosest(o, "New", 1, 0, True, "inch")
        Assert.Equal("Pad", Selection.ExtractPropertiesFromSelected(o, "inch").Type)
        Selection.SelectClosest(o, "New", 1, 0, False, True, "inch")
        Assert.Equal("Pad", Selection.ExtractPropertiesFromSelected(o, "inch").Type)
        Selection.SelectClosestFromMultiplePoints(o, "New", "1 0", True, "inch")
        Assert.Equal("Pad", Selection.ExtractPropertiesFromSelected(o, "inch").Type)
    End Sub

    <Fact>
    Public Sub J9_CustomPadFromFrameLeavesTheCurrentDCodeAsItWas()
        Pad(1, 0, 0)
        Display.DrawFrame(o, 0, 0, 0.5, 0.5, "inch")
        Assert.True(Tool.BuildCustomPadFromFrame(o, 20))
        Pad(1, 1, 1)
        Selection.SelectClosest(o, "New", 1, 1, False, "inch")
        Dim p = Selection.ExtractPropertiesFromSelected(o, "inch")
        ' The extents of ±0.005 inch match the 0.01-inch D10 pad, so the frame-built D20 did not
        ' replace it.
        Assert.Equal({"1.00500000", "0.99500000"}, {p.X1, p.X2})
    End Sub

    <Fact>
    Public Sub J9_MoveAndCopyInUnitsTheHostRefusesFailAndLeaveTheData()
        Pad(1, 1, 1)
        Selection.SelectLayer(o, 1, "New")
        Assert.ThrowsAny(Of Exception)(Sub() Tool.MoveSelected(o, 0, 1, "parsec"))
        Assert.ThrowsAny(Of Exception)(Sub() Tool.CopySelected(o, 1, 0, "parsec"))
        Selection.SelectLayer(o, 1, "New")
        ' The layer is selected again before reading. A single centre still at (1, 1) shows that
        ' neither failed call moved or copied anything.
        Assert.Equal("1 1 1", Selection.GetElementSelectedCenter(o, "inch"))
    End Sub

    <Fact>
    Public Sub J9_ToolsInsertCopyMoveTransferAndMarkComponents()
        Layer.SetCurrent(o, 1)
        Tool.InsertPad(o, 12, 1, 1, 0.2, 0.2, "inch")
        ' The current D-code follows the last inserted pad.
        Assert.Equal(12, Tool.GetDCode(o))
        Selection.SelectLayer(o, 1, "New")
        Tool.CopySelected(o, 1, 0, "inch")
        Tool.MoveSelected(o, 0, 1, "inch")
        Selection.SelectLayer(o, 1, "New")
        ' The pair differs by (1, -1), which fits only the original pad moving up 1 while its
        ' copy, 1 to the right, stayed put.
        Assert.Equal("1 0.8 2.2" & vbCrLf & "1 1.8 1.2", Selection.GetElementSelectedCenter(o, "inch"))

        Tool.ShowMarker(o, "0.8", "2.2", "inch")
        ' (0.8, 2.2) inch reads back as "800, 2200" in mil.
        Assert.Equal("800, 2200", Tool.GetMarker(o, "mil"))
        Tool.HideMarker(o)
        Assert.False(Tool.IsMarkerVisible(o))

        Tool.TransferSelected(o, 2)
        Assert.False(Selection.HasSomethingSelected(o))
        Selection.SelectLayer(o, 2, "New")
        Assert.True(Tool.ConvertOneFootprintToComponent(o, "U1"))
        Selection.Clear(o)
        Selection.SelectComponentByRef(o, "U1")
        Dim p = Selection.ExtractPropertiesFromSelected(o, "inch")
        ' The component's centre is the midpoint of its two pads (0.8, 2.2) and (1.8, 1.2).
        ' TrimEnd turns "1.30000000" into "1.3".
        Assert.Equal({"Component", "U1", "1.3", "1.7"}, {p.Type, p.RefDes, p.CenterX.TrimEnd("0"c), p.CenterY.TrimEnd("0"c)})

        Tool.InsertText(o, "AB", 10, 0.1, False)
        p = Selection.ExtractPropertiesFromSelected(o, "inch")
        Assert.Equal({"Text", "0.20000000", "0.10000000"}, {p.Type, p.X1, p.Y1})
    End Sub

    <Fact>
    Public Sub J10_DisplayZoomsCentresAndKeepsItsModes()
        Display.SetUnits(o, "mm")
        Assert.Equal("mm", Display.Units(o))
        Display.ZoomOnRegion(o, 0, 0, 50.8, 25.4, "mm")
        ' The region 0 to 50.8 by 0 to 25.4 mm is centred at (25.4, 12.7).
        Assert.Equal({"25.4", "12.7"}, Display.GetViewCenter(o, "mm"))
        Assert.Equal("5", Display.GetZoom(o))
        Display.SetZoom(o, "2.5")
        Display.SetViewCenter(o, "1", "2", "inch")
        Assert.Equal({"1", "2"}, Display.GetViewCenter(o, "inch"))

        Pad(1, 0, 0)
        Pad(1, 4, 2)
        Display.ZoomAll(o, False)
        ' ZoomAll centres on the pads at (0, 0) and (4, 2), giving (2, 1).
        Assert.Equal({"2", "1"}, Display.GetViewCenter(o, "inch"))

        Display.DrawFrame(o, 0, 0, 1, 1, "inch")
        Assert.True(Display.IsFrameVisible(o))
        Tool.InsertPoligonOnFrame(o)
        Display.SetFrameVisibility(o, False)
        Assert.False(Display.IsFrameVisible(o))
        Display.SetPolygonsVisibility(o, False)
        Selection.SelectAll(o)
        ' With polygons hidden, SelectAll catches only the two pads. Shown again, the frame
        ' polygon makes 3.
        Assert.Equal(2, Selection.GetSelectedElementCounts(o))
        Display.SetPolygonsVisibility(o, True)
        Selection.SelectAll(o)
        Assert.Equal(3, Selection.GetSelectedElementCounts(o))

        Display.RunBackground(o)
        Assert.Equal("Background", Display.GetRunningMode(o))
        Display.SetRunningMode(o, "Foreground")
    End Sub

    <Fact>
    Public Sub MissingLayersGiveZeroOrMinusOne()
        Layer.SetName(o, 1, "Only")
        Assert.Equal(0, Layer.GetLayerNumberByName(o, "Nope"))
        Assert.Equal(0, Layer.GetTopSMLayerNumber(o))
        Assert.Equal(0, Layer.GetTopComponentLayerNumber(o))
        ' A missing plated-drill layer gives -1, unlike the lookups above, which give 0.
        Assert.Equal(-1, Layer.GetPlatedDrillLayerNumber(o))
    End Sub

    <Fact>
    Public Sub NothingSelectedReadsBackEmpty()
        Assert.False(Selection.HasSomethingSelected(o))
        Dim p = Selection.ExtractPropertiesFromSelected(o, "inch")
        Assert.Equal({"", "", ""}, {p.Type, p.CenterX, p.X1})
        Assert.Empty(Selection.GetXYDataOfSelectedElements(o, "inch"))

        Pad(1, 0, 0)
        Selection.SelectLayer(o, 1, "New")
        Layer.SetVisibility(o, 1, False)
        ' Hiding the layer makes its selected pad count as nothing selected.
        Assert.False(Selection.HasSomethingSelected(o))
        Assert.Equal("", Selection.ExtractPropertiesFromSelected(o, "inch").CenterX)
    End Sub

    <Fact>
    Public Sub BlankQueriesMatchNothingAndLikenessKeepsToItsThresholds()
        Assert.Null(LayerCatalog.FindBestMatch("   "))
        ' "Inner Copper" is 0.58 like "Top Copper": under FindBestMatch's 0.6, over FindBestMatches' 0.5.
        Assert.Null(LayerCatalog.FindBestMatch("Inner Copper"))
        ' Only the two copper entries reach 0.5, so fewer than the three asked for come back.
        Assert.Equal({"TopCopper", "BottomCopper"}, LayerCatalog.FindBestMatches("Inner Copper", 3).Select(Function(d) d.KeyName))
    End Sub

    <Fact>
    Public Sub UnitsTheHostRefusesFallBackToDisplayUnits()
        Display.SetUnits(o, "mil")
        Pad(1, 100, 200, "parsec")
        Selection.SelectAll(o)
        ' An unknown unit falls back to the display units (mil): the pad placed at 100, 200
        ' "parsec" reads back as 100, 200 mil.
        Assert.Equal("1 100 200", Selection.GetElementSelectedCenter(o, "parsec"))
        Tool.ShowMarker(o, "5", "6", "parsec")
        Assert.Equal("5, 6", Tool.GetMarker(o, "parsec"))
        Selection.SelectClosest(o, "New", 100, 200, False, "parsec")
        Assert.Equal("100.00000000", Selection.ExtractPropertiesFromSelected(o, "mil").CenterX)
        Display.SetViewCenter(o, "300", "400", "parsec")
        Assert.Equal({"300", "400"}, Display.GetViewCenter(o, "parsec"))
    End Sub
End Class
