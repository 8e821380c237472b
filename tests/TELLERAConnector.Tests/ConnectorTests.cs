using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using CAMIntegration;
using TELLERAConnectorLibrary;
using TELLERAFileSystem;
using Xunit;

namespace TELLERAConnector.Tests
{
    /// <summary>The test classes drive the one host and the one connector, whose model file stays
    /// in the folder of the first job loaded: they run one after another with one job folder.</summary>
    [CollectionDefinition("Connector")]
    public class ConnectorCollection : ICollectionFixture<JobFolder> { }

    /// <summary>The folder of the jobs for all the test classes, removed at their end.</summary>
    public sealed class JobFolder : IDisposable
    {
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "connector-tests-" + Guid.NewGuid().ToString("N"));

        public JobFolder()
        {
            Directory.CreateDirectory(Dir);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "board.job"), Path.Combine(Dir, "board.job"));
        }

        public void Dispose() => Directory.Delete(Dir, true);

        /// <summary>Loads the job into the host, as it opens one before the add-on starts, and
        /// gives the connector the model and an empty working area.</summary>
        public static TELLERAConnectorLibrary.TELLERAConnector Start(string job, PCBModel model)
        {
            CAMObject cam = CAMObject.GetInstance("PCBNavigator");
            CAMFile.LoadJob(cam, job);
            // As a freshly started host: selections reach every visible layer (the connector
            // leaves them limited to the current one).
            Layer.OnlyCurrentLayer(cam, false);
            var connector = TELLERAConnectorLibrary.TELLERAConnector.GetInstance("PCBNavigator");
            connector.SetCurrentModel(model);
            connector.CurrentWorkingArea = new WorkingAreaState();
            connector.CurrentFilterList.Clear();
            connector.PCBVisibleRefDes.Clear();
            connector.PCBHightlightedRefDes.Clear();
            return connector;
        }
    }

    /// <summary>
    /// Jobs J18-J21 and J25-J29 through TELLERAConnector.GetInstance, as the example add-on joins
    /// it, on the host stand-in (the test runner is the host launcher's child). Each test loads
    /// board.job afresh: layers 1 (found by extension only), 2 top mask, 3 top silk, 4 bottom
    /// mask, 5 bottom copper, 6 outline, 7 "TopStencil" (found by name only); R1 and C1 have pads
    /// on layers 1 and 2, U1 on layers 4 and 5. The helper layers come next, from layer 8.
    /// </summary>
    [Collection("Connector")]
    public class ConnectorTests
    {
        private readonly string Dir;
        private readonly TELLERAConnectorLibrary.TELLERAConnector connector;
        private readonly CAMObject cam;
        private readonly PCBModel model;

        public ConnectorTests(JobFolder folder)
        {
            Dir = folder.Dir;
            // The host opens the job before the add-on starts, so the model file goes beside it.
            model = new PCBModel { UNDISCOVERED_SPOT_HEIGHT = 10 };
            connector = JobFolder.Start(Path.Combine(Dir, "board.job"), model);
            cam = connector.GetCAMObject();
            connector.GetTemplateViewList().Clear();
            connector.SwitchLayers2ColorMode();
            File.Delete(connector.GetFilePath());
        }

        private void Add(string refdes, string partNumber, string side, double x, double y, string mpn = null)
        {
            var sc = new SmartComponent { ReferenceDesignator = refdes };
            sc.BomElement.Internal_PN = partNumber;
            sc.BomElement.ManufacturerPartNo = mpn ?? partNumber;
            sc.PnpElement.ReferenceDesignator = refdes;
            sc.PnpElement.Side = side;
            sc.PnpElement.LocationX = x.ToString(CultureInfo.InvariantCulture);
            sc.PnpElement.LocationY = y.ToString(CultureInfo.InvariantCulture);
            sc.Locations.Add(new PCBElementLocation { X = sc.PnpElement.LocationX, Y = sc.PnpElement.LocationY });
            connector.AddSmartComponent(sc);
        }

        private PCBLayer SetUpBoard()
        {
            Add("R1", "RES-10K", "Top", 500, 500);
            Add("C1", "CAP-100N", "Top", 1000, 800);
            Add("U1", "IC-SOIC8", "Bottom", 1500, 1000);
            connector.SetUpLayers(true);
            return model.LayerNumbers;
        }

        private int Count(int layer) => Layer.GetElementCount(cam, layer);

        [Fact]
        public void J18_ModelAndComponentLayersSavedAndRestored()
        {
            Assert.Same(connector, TELLERAConnectorLibrary.TELLERAConnector.GetInstance());
            PCBLayer n = SetUpBoard();
            connector.AddCustomComponentSpot(500, 500, "R1", n.TopComponent, 10);
            Assert.Equal(2, Count(n.TopComponent));

            connector.Save();
            string fingerprint = connector.modelFingerprint;
            Assert.NotEqual("", fingerprint);
            connector.SetCurrentModel(new PCBModel());
            TELLERAConnectorLibrary.TELLERAConnector.Load();
            Assert.Equal(new[] { "C1", "R1", "U1" }, connector.GetCurrentModel().SmartComponents.Keys.OrderBy(k => k));
            Assert.Equal("Bottom", connector.GetCurrentModel().SmartComponents["U1"].PnpElement.Side);
            Assert.Equal(fingerprint, connector.modelFingerprint);

            // The component layers are emptied and read back from the exported ComponentLayer.bin.
            connector.RestoreCAM2PreviousLoaded();
            Assert.Equal(2, Count(n.TopComponent));
        }

        [Fact]
        public void J19_HelperLayersSetUpAndBoardLayersFound()
        {
            PCBLayer n = SetUpBoard();
            Assert.Equal(new[] { 1, 2, 3, 4, 5, 6 }, new[] { n.TopCopperPaste, n.TopSolderMask, n.TopSilkScreen, n.BottomSolderMask, n.BottomCopperPaste, n.BorderOutline });
            Assert.Equal(new[] { 8, 9, 10, 11, 12, 13, 14, 15, 16 }, new[] { n.TopComponent, n.BottomComponent, n.TopVisible, n.BottomVisible,
                n.TopHighlight, n.BottomHighlight, n.ViewDescriptionBg, n.ViewDescriptionText, n.HighlightedPad });
            Assert.Equal(new[] { "TopComponents", "BottomComponents", "TopVisibleComponents", "BottomVisibleComponents", "TopSelectedComponents",
                "BottomSelectedComponents", "ViewDescription - Background", "ViewDescription - Text" }, Enumerable.Range(8, 8).Select(l => Layer.GetName(cam, l)));
            Assert.Equal(new[] { "CMU", "CML", "NFL" }, new[] { 8, 9, 10 }.Select(l => Layer.GetTypeName(cam, l)));
            Assert.False(Layer.IsVisible(cam, n.TopComponent));
            Assert.True(Layer.IsVisible(cam, n.TopHighlight));

            // On a fresh model the finders ask the host: by type, then extension, then name.
            connector.SetCurrentModel(new PCBModel());
            Assert.Equal(1, connector.GetTopCopperPasteLayer());
            Assert.Equal(7, connector.GetTopStencilLayer());
            Assert.Equal(2, connector.GetTopSolderPasteLayer());
            Assert.Equal(6, connector.GetBorderOutlineLayer());
            Assert.Equal(0, connector.GetBottomSilkScreenLayer());
        }

        [Fact]
        public void J20_HighlightAndZoomOnComponents()
        {
            PCBLayer n = SetUpBoard();
            connector.ShowMasterPCBSpotLocation();
            Assert.Equal(4, Count(n.TopVisible));

            connector.SingleHighlightedComponent(model.SmartComponents["C1"]);
            Assert.Equal(new[] { "C1" }, connector.PCBHightlightedRefDes);
            Assert.Equal(2, Count(n.TopHighlight));
            connector.AdjustZoomToSingleSelectedComponent();
            double[] center = Display.GetViewCenter(cam, "mil").Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
            Assert.Equal(1000, center[0], 3);
            Assert.InRange(center[1], 795, 810);

            connector.SetMultipleHighlightedComponent(new List<SmartComponent> { model.SmartComponents["R1"], model.SmartComponents["U1"] });
            Assert.Equal(new[] { "R1", "U1" }, connector.PCBHightlightedRefDes.OrderBy(r => r));
            Assert.Equal(new[] { 2, 2 }, new[] { Count(n.TopHighlight), Count(n.BottomHighlight) });
        }

        [Fact]
        public void J21_ComponentIdentifiedFromCursorAndSelection()
        {
            PCBLayer n = SetUpBoard();
            // U1's pads become a CAM component on the bottom visible layer.
            Selection.SelectLayer(cam, 4, "New");
            Tool.ReplicateSelected(cam, n.BottomVisible);
            Selection.SelectLayer(cam, n.BottomVisible, "New");
            Assert.True(Tool.ConvertOneFootprintToComponent(cam, "U1"));
            model.SmartComponents["U1"].IsCAMComponent = true;
            Assert.True(connector.GetSmartComponentFromCursor("1500, 1000"));
            Assert.Equal(new[] { "U1" }, connector.PCBHightlightedRefDes);

            // An unidentified component is found by its spot on a visible layer.
            connector.ShowMasterPCBSpotLocation();
            Layer.SetCurrent(cam, n.TopVisible);
            Selection.SelectClosest(cam, "New", 1000, 801, false, false, "mil");
            Assert.Equal("", connector.IdentifyComponentFromSelected());
            Assert.Equal(new[] { "C1" }, connector.PCBHightlightedRefDes);
            Assert.Equal("C1", connector.CurrentWorkingArea.HighlightedComponents.Single().ReferenceDesignator);
            // So is a cursor on a spot, which stands above its location (its lower edge there).
            Assert.True(connector.GetSmartComponentFromCursor("500, 505"));
            Assert.Equal(new[] { "R1" }, connector.PCBHightlightedRefDes);
        }

        [Fact]
        public void J25_ViewDescriptionBannerDrawnOverTheBoard()
        {
            PCBLayer n = SetUpBoard();
            string[] center = Display.GetViewCenter(cam, "mil");
            connector.ShowSmartViewDescription("Top side parts to inspect");
            connector.ShowSmartViewDescription("Bottom side parts to inspect");
            Assert.Equal(new[] { 1, 1 }, new[] { Count(n.ViewDescriptionBg), Count(n.ViewDescriptionText) });
            Assert.Equal("ViewDescription - Text", Layer.GetName(cam, n.ViewDescriptionText));
            Assert.Equal(center, Display.GetViewCenter(cam, "mil"));

            // The text is centred on the board (0 to 2000 mil) inside the band above it.
            Layer.MakeOnlyVisible(cam, n.ViewDescriptionText.ToString());
            Selection.SelectLayer(cam, n.ViewDescriptionText, "New");
            Selection.SelectionProperties text = Selection.ExtractPropertiesFromSelected(cam, "mil");
            Assert.Equal(1000, double.Parse(text.CenterX, CultureInfo.InvariantCulture), 3);
            Assert.Equal(Layer.GetColor(cam, n.ViewDescriptionText), (int)Layer.Color.Yellow);

            // An empty text keeps the banner that is there.
            connector.ShowSmartViewDescription("");
            Selection.SelectLayer(cam, n.ViewDescriptionText, "New");
            Assert.Equal(text.X1, Selection.ExtractPropertiesFromSelected(cam, "mil").X1);
        }

        [Fact]
        public void J26_ComponentListGroupedAndFiltered()
        {
            Add("R1", "RES-10K", "Top", 500, 500);
            Add("R2", "RES-10K", "Top", 600, 500);
            Add("U1", "IC-SOIC8", "Bottom", 1500, 1000);
            connector.UpdateDataItems(1);
            Assert.Equal(new[] { "R1, R2|2|Top", "U1|1|Bottom" },
                connector.CurrentWorkingArea.ListComponents.Select(r => r.ReferenceDesignator + "|" + r.ComponentCount + "|" + r.PCBSide));

            connector.CurrentFilterList.Add(new SmartFilterEntry("searchText", "R2"));
            connector.ReloadVisibleComponentsWithFilters();
            Assert.Equal(new[] { "R2" }, connector.CurrentWorkingArea.VisibleComponents.Select(r => r.ReferenceDesignator));

            connector.CurrentFilterList.Clear();
            connector.CurrentFilterList.Add(new SmartFilterEntry("side", "-1"));
            connector.UpdateDataItems(0);
            Assert.Equal(new[] { "U1" }, connector.CurrentWorkingArea.VisibleComponents.Select(r => r.ReferenceDesignator));
            Assert.Equal("-1", connector.CurrentFilters["side"]);
        }

        [Fact]
        public void J27_SmartViewsWrittenLoadedAndCompared()
        {
            // SaveSmartViewFromCurrentSettings takes a CustomWidgets.SmartViewItem, whose WPF image
            // field Mono cannot load, so the view it would store is put in the list here.
            Add("R1", "RES-10K", "Top", 500, 500);
            connector.GetTemplateViewList().Add(new SmartView
            {
                Hash = Utility.ComputeSha256Hash("Top parts"), Name = "Top parts", Description = "Only the top", Marker = "",
                SmartFilterList = new List<SmartFilterEntry> { new SmartFilterEntry("side", "1") },
                EnvironmentSettingsList = new List<SmartFilterEntry>(), WorkingArea = connector.CurrentWorkingArea.Clone()
            });

            string saved = Path.Combine(Dir, "views", "global.svf"), loaded = Path.Combine(Dir, "views", "loaded.svf");
            Assert.True(connector.SaveSmartViewsOnFile(saved, connector.GetTemplateViewList()));
            connector.GetTemplateViewList().Clear();
            connector.LoadTemplateViewsFromFile(loaded, saved);
            SmartView view = connector.GetTemplateViewList().Single();
            Assert.Equal(new[] { "Top parts", "Only the top", "1" }, new[] { view.Name, view.Description, view.SmartFilters["side"] });
            Assert.Equal("R1", view.WorkingArea.ListComponents.Single().ReferenceDesignator);
            Assert.True(TELLERAConnectorLibrary.TELLERAConnector.HaveSameContent(saved, loaded));

            // A template that cannot be read replaces the file and leaves no views, not stale ones.
            File.WriteAllText(saved, "not a view list");
            connector.LoadTemplateViewsFromFile(loaded, saved);
            Assert.Empty(connector.GetTemplateViewList());
            Assert.True(TELLERAConnectorLibrary.TELLERAConnector.HaveSameContent(saved, loaded));
        }

        [Fact]
        public void J28_DarkAndColourModesLayersBySideAndEvents()
        {
            SetUpBoard();
            // The banner text layer, the last one saved, has a colour of the user's.
            Layer.SetColor(cam, model.LayerNumbers.ViewDescriptionText, 3);
            connector.SaveOriginalLayerState();
            connector.SwitchLayers2DarkMode();
            Assert.Equal(new[] { 7, 8, 7 }, new[] { 1, 3, 5 }.Select(l => Layer.GetColor(cam, l)));
            connector.SwitchLayers2ColorMode();
            Assert.Equal(new[] { 2, 8, 9 }, new[] { 1, 3, 5 }.Select(l => Layer.GetColor(cam, l)));
            Assert.Equal(model.OriginalLayerList.Select(l => l.Color), model.OriginalLayerList.Select(l => Layer.GetColor(cam, l.Number)));

            connector.ShowLayersBySide(PCBLayer.Side.Bottom);
            Assert.Equal(new[] { false, false, true, true }, new[] { 1, 3, 5, 6 }.Select(l => Layer.IsVisible(cam, l)));
            connector.PrepareLayersForEvent(PCBEvent.SELECTION_FAIL_NAME);
            Assert.Equal(new[] { true, true, true }, new[] { 1, 3, 5 }.Select(l => Layer.IsVisible(cam, l)));
            connector.ShowLayersBySideInDarkMode(PCBLayer.Side.Top);
            Assert.Equal(new[] { true, false }, new[] { 1, 5 }.Select(l => Layer.IsVisible(cam, l)));
            Assert.Equal(7, Layer.GetColor(cam, 1));
        }

        [Fact]
        public void J28_CyanPadsThenCloseAndStartOver()
        {
            PCBLayer n = SetUpBoard();
            int pads = n.HighlightedPad;
            // R1 is identified: only C1's two pads on the top mask are pending. Selections are
            // limited to the current layer, as the connector leaves them after finding pads.
            Layer.OnlyCurrentLayer(cam, true);
            model.SmartComponents["R1"].IsCAMComponent = true;
            model.SmartComponents["R1"].Pads.Add(new List<PCBElement> { new PCBElement { centerX = "470", centerY = "500" }, new PCBElement { centerX = "530", centerY = "500" } });
            connector.ShowCyanUnidentifiedPads(1);
            Assert.Equal(2, Count(pads));
            Assert.Equal((int)Layer.Color.Cyan, Layer.GetColor(cam, pads));
            Assert.Equal("Pads Pending Identification", Layer.GetName(cam, pads));

            connector.ShowMasterPCBSpotLocation();
            connector.StartOverSmartProject();
            Assert.Empty(model.SmartComponents);
            Assert.Empty(connector.CurrentWorkingArea.LayerList);
            Assert.Equal(new[] { 0, 0, 0 }, new[] { n.TopComponent, n.TopVisible, n.HighlightedPad });
            Assert.Equal(new[] { 0, 0 }, new[] { Count(10), Count(pads) });
            Assert.Equal("SIG", Layer.GetTypeName(cam, 10));
        }

        [Fact]
        public void J29_PartNumberIndex()
        {
            Add("R1", "RES-10K", "Top", 500, 500);
            Add("R2", "res-10k", "Top", 600, 500);
            Add("U1", "IC-SOIC8", "Bottom", 1500, 1000, "");
            connector.RebuildIndexAlgorithm();
            Assert.Equal(new[] { "R1", "R2" }, connector.GetSmartComponentsByMpn("Res-10K").Select(sc => sc.ReferenceDesignator));
            Assert.Empty(connector.GetSmartComponentsByMpn("CAP-1U"));
            Assert.Equal(new[] { "RES-10K", "IC-SOIC8" }, connector.GetAllManufacturerPartNo());
            Assert.Equal(new[] { "RES-10K" }, connector.GetAllKnownManufacturerPartNo());
        }

        [Fact]
        public void ErrorPaths_UnknownRefdesNothingSelectedNoModelFile()
        {
            PCBLayer n = SetUpBoard();
            connector.ShowSingleSpotLocation("X9");
            Assert.Equal(0, Count(n.TopHighlight) + Count(n.BottomHighlight));
            Assert.Throws<KeyNotFoundException>(() => connector.CancelHighlightPads("X9"));

            connector.AddHighlightedComponent(PCBDataItem.BuildFromSmartComponent(model.SmartComponents["R1"]));
            Selection.Clear(cam);
            Assert.StartsWith("Select a Footprint", connector.IdentifyComponentFromSelected());
            Assert.Empty(connector.CurrentWorkingArea.HighlightedComponents);
            Assert.False(connector.GetSmartComponentFromCursor("1500"));

            // Without a model file, loading keeps the model; a model without components writes none.
            TELLERAConnectorLibrary.TELLERAConnector.Load();
            Assert.Same(model, connector.GetCurrentModel());
            connector.SetCurrentModel(new PCBModel());
            connector.Save();
            Assert.False(File.Exists(connector.GetFilePath()));
            // A model file that cannot be written is the caller's error to see.
            connector.SetCurrentModel(model);
            Directory.CreateDirectory(connector.GetFilePath());
            Assert.ThrowsAny<IOException>(() => connector.Save());
            Directory.Delete(connector.GetFilePath());
        }
    }
}
