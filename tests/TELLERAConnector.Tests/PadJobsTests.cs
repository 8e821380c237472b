/*
 * Tests pad finding, component smartification, panel-grid analysis and XY calibration on a small
 * generated panel job. The constructor writes the job file and starts the connector on it with a
 * fresh model, then adds one smart component per entry of Parts. It rebuilds the connector's index
 * only after all of them are added. Each test first calls SetUpLayers(true), then drives the
 * connector and checks the model, the CAM layers or the callback logs. Pads are written in inches
 * and compared in mils, through the text form that N gives.
 */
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
    /// <summary>
    /// Jobs J22-J24 on a panel of 2 rows and 3 columns at a 1000 mil pitch, written by Panel():
    /// layer 1 top copper, 2 top mask (the same pads), 3 bottom mask (empty), 4 outline. Each board holds
    /// R1 (RES-10K, pads 60 mil apart in X), R2 (RES-10K turned 90 degrees), C1 (CAP-100N, pads
    /// apart in Y) and U1 (IC-QFN4, four pads). The parts stand on the first board.
    /// </summary>
    [Collection("Connector")]
    public class PadJobsTests
    {
        /// <summary>
        /// Pads holds pad centres as flat x,y pairs in mils around the placement X,Y: R1 at 300,300
        /// has pads at 270,300 and 330,300, and U1 has four pairs, 30 mil out on both axes.
        /// </summary>
        private static readonly (string RefDes, string PartNumber, double X, double Y, double Angle, double[] Pads)[] Parts =
        {
            ("R1", "RES-10K", 300, 300, 0, new double[] { 270, 300, 330, 300 }),
            ("R2", "RES-10K", 300, 600, 90, new double[] { 300, 570, 300, 630 }),
            ("C1", "CAP-100N", 600, 300, 0, new double[] { 600, 270, 600, 330 }),
            ("U1", "IC-QFN4", 700, 700, 0, new double[] { 670, 670, 730, 670, 670, 730, 730, 730 }),
        };

        private readonly TELLERAConnectorLibrary.TELLERAConnector connector;
        private readonly CAMObject cam;
        private readonly PCBModel model;
        /// <summary>
        /// Collects callback messages in the order they arrive; tests compare it whole, so every
        /// entry and its order count.
        /// </summary>
        private readonly List<string> log = new List<string>();

        /// <summary>
        /// The steps run in a fixed order: the model is set before Start reads the panel file, the
        /// CAM object is taken from the started connector, and RebuildIndexAlgorithm runs once
        /// after every part is added.
        /// </summary>
        public PadJobsTests(JobFolder folder)
        {
            model = new PCBModel { UNDISCOVERED_SPOT_HEIGHT = 10 };
            connector = JobFolder.Start(Panel(Path.Combine(folder.Dir, "panel.job")), model);
            cam = connector.GetCAMObject();
            foreach (var p in Parts)
                Add(p.RefDes, p.PartNumber, p.X, p.Y, p.Angle);
            connector.RebuildIndexAlgorithm();
        }

        /// <summary>
        /// Writes a header, four layer records and one layer-4 element, then one Pad record per pad
        /// for layers 1 and 2 only, leaving layer 3 empty: 10 pads a board times 6 boards gives 60
        /// pads a layer, 120 in all.
        /// </summary>
        private static string Panel(string path)
        {
            var lines = new List<string> { "CAMHOST\tJob", "L\t1\tTop\tCPU\tGTL\t2\t1\t0", "L\t2\tTopSolderMask\tMSU\tGTS\t5\t1\t0",
                "L\t3\tBottomSolderMask\tMSL\tGBS\t13\t1\t0", "L\t4\tOutline\tBOL\t\t7\t1\t0", "E\t4\tTrace\t12\t0\t0\t3\t0.01\t\t" };
            for (int layer = 1; layer <= 2; layer++)
                for (int row = 0; row < 2; row++)
                    for (int col = 0; col < 3; col++)
                        foreach (var p in Parts)
                            for (int i = 0; i < p.Pads.Length; i += 2)
                            {
                                // Mils plus the board's column and row pitch, turned to inches:
                                // R1's first pad on column 2, row 1 is (270+2000)/1000 = 2.27,
                                // (300+1000)/1000 = 1.3.
                                double x = (p.Pads[i] + col * 1000) / 1000, y = (p.Pads[i + 1] + row * 1000) / 1000;
                                // Each pad is a 20 mil square around its centre: for 2.27,1.3 the
                                // corners are 2.26,1.29 and 2.28,1.31.
                                lines.Add(string.Join("\t", "E", layer, "Pad", 11, N(x - 0.01), N(y - 0.01), N(x + 0.01), N(y + 0.01), "", ""));
                            }
            File.WriteAllLines(path, lines);
            return path;
        }

        /// <summary>
        /// Formats with at most four decimals and no trailing zeros in the invariant culture, so
        /// 300 gives "300" and 2.27 gives "2.27" on any machine locale, and float noise past the
        /// fourth decimal drops out of text comparisons.
        /// </summary>
        private static string N(double v) => v.ToString("0.####", CultureInfo.InvariantCulture);

        /// <summary>
        /// Gives every part a top-side placement with one location at X,Y, and a BOM size of 80 by
        /// 40 mil, or 80 by 80 for IC-QFN4.
        /// </summary>
        private void Add(string refdes, string partNumber, double x, double y, double angle)
        {
            var sc = new SmartComponent { ReferenceDesignator = refdes };
            sc.BomElement.Internal_PN = partNumber;
            sc.BomElement.ManufacturerPartNo = partNumber;
            sc.BomElement.Width = "80";
            sc.BomElement.Lenght = partNumber == "IC-QFN4" ? "80" : "40";
            sc.PnpElement.ReferenceDesignator = refdes;
            sc.PnpElement.Side = "Top";
            sc.PnpElement.Orientation = N(angle);
            sc.PnpElement.LocationX = N(x);
            sc.PnpElement.LocationY = N(y);
            sc.Locations.Add(new PCBElementLocation { X = N(x), Y = N(y) });
            connector.AddSmartComponent(sc);
        }

        private int Count(int layer) => Layer.GetElementCount(cam, layer);

        /// <summary>
        /// Reads only the first pad list and sorts the centres as text, so the comparison does not
        /// depend on the order the pads were found in.
        /// </summary>
        private IEnumerable<string> PadCentres(string refdes) =>
            model.SmartComponents[refdes].Pads[0].Select(p => N(p.d_centerX) + " " + N(p.d_centerY)).OrderBy(s => s);

        [Fact]
        public void J22_PadsFoundForAPartNumberAndCopiedToEveryPart()
        {
            connector.SetUpLayers(true);
            connector.AutoIdentifyMPNPads("RES-10K");
            // R1 has only one location, so it gets only the two pads on the first board.
            Assert.Equal(new[] { "270 300", "330 300" }, PadCentres("R1"));
            Assert.Equal(new[] { "300 570", "300 630" }, PadCentres("R2"));
            // Every pad bound to R2 is recorded on layer 2, the top mask, and not on the copper
            // layer.
            Assert.All(model.SmartComponents["R2"].Pads[0], p => Assert.Equal(2, p.layer));
            // Only RES-10K was requested, so C1 stays without pads.
            Assert.Empty(model.SmartComponents["C1"].Pads);
            // A cursor on one of R2's pads finds R2 by the pads it was given.
            Assert.True(connector.GetSmartComponentFromCursor("300, 630"));
            Assert.Equal(new[] { "R2" }, connector.PCBHightlightedRefDes);
        }

        [Fact]
        public void J22_PartsMadeSmartWithTheirPadsBoundAndASpotForOneWithout()
        {
            connector.SetUpLayers(true);
            PCBLayer n = model.LayerNumbers;
            // D1 stands at 1500,1500, where no pad of the panel lies within its 80 by 40 mil body,
            // so it cannot be made smart.
            Add("D1", "LED-RED", 1500, 1500, 0);
            connector.RebuildIndexAlgorithm();
            connector.AutoIdentifySmartComponentPads(model.SmartComponents["U1"]);
            Assert.Equal(new[] { "670 670", "670 730", "730 670", "730 730" }, PadCentres("U1"));
            connector.AutoIdentifyMPNPads("RES-10K");

            // Parts with pads become CAM components; one Converting message is logged per part
            // number that has such parts, then one Sync message.
            connector.MakeAllComponentsSmart(6, "Smartify", (title, message, progress, stage) => log.Add(message));
            Assert.Equal(new[] { "R1", "R2", "U1" }, model.SmartComponents.Values.Where(sc => sc.IsCAMComponent).Select(sc => sc.ReferenceDesignator));
            Assert.Equal(new[] { "Converting RES-10K to smart components", "Converting IC-QFN4 to smart components", "Sync Components" }, log);
            // Three components, and the spot and label of C1 and of D1.
            Assert.Equal(7, Count(n.TopComponent));
            // The pad highlight layer ends empty after the conversion.
            Assert.Equal(0, Count(n.HighlightedPad));
        }

        [Fact]
        public void J23_ProcessingPipelineReportsItsProgress()
        {
            // The flag records that PreProcessComponentsFromScratch ran its completion callback.
            bool imported = false;
            var progress = new List<string>();
            // Each progress line holds the percent, the stage and the message, so the expected
            // list below checks all three.
            Action<string, string, int, string> onProgress = (title, message, percent, stage) => progress.Add(percent + " " + stage + " " + message);
            Action<string, string, string> onLog = (level, message, detail) => log.Add(level + " " + message);

            connector.PreProcessComponentsFromScratch(onLog, () => imported = true);
            connector.SetUpLayers(true);
            // The set holds RES-10K, CAP-100N and IC-QFN4, so every part, C1 included, is
            // processed.
            connector.ProcessComponents(new HashSet<string>(connector.GetAllManufacturerPartNo()), false, 6, "Process", onProgress, onLog);
            Assert.All(model.SmartComponents.Values, sc => Assert.True(sc.IsCAMComponent, sc.ReferenceDesignator));

            // Redone from the pads found, on helper layers set up afresh.
            connector.ProcessComponentsFromPadConversion(0, true, "ALL", 6, "Process", onProgress, onLog);
            connector.PostProcessComponentsFromScratch(onLog);
            // The list is compared in full and in order: pad extraction reports 50 for each part
            // number, then SMARTIFY rises to 100, and any extra or reordered step fails the test.
            Assert.Equal(new[] { "50 PAD_EXTRACTION Processing components from: RES-10K", "50 PAD_EXTRACTION Processing components from: CAP-100N",
                "50 PAD_EXTRACTION Processing components from: IC-QFN4", "71 SMARTIFY Converting RES-10K to smart components",
                "77 SMARTIFY Converting CAP-100N to smart components", "82 SMARTIFY Converting IC-QFN4 to smart components",
                "83 SMARTIFY Sync Components", "83 SMARTIFY Finishing Process", "100 SMARTIFY Finishing Process" }, progress);
            // Not one log entry at any level was raised by the whole pipeline.
            Assert.Empty(log);
            Assert.Equal(new[] { "C1", "R1", "R2", "U1" }, connector.CurrentWorkingArea.VisibleComponents.Select(r => r.ReferenceDesignator).OrderBy(r => r));
            // Each of the four parts has one element on the component layer and one on the visible
            // layer.
            Assert.Equal(new[] { 4, 4 }, new[] { Count(model.LayerNumbers.TopComponent), Count(model.LayerNumbers.TopVisible) });
            Assert.True(Layer.IsVisible(cam, model.LayerNumbers.TopVisible));
            Assert.True(imported);
        }

        [Fact]
        public void J24_PanelGridFoundAndXYDataCalibrated()
        {
            connector.SetUpLayers(true);
            // The grid is found from the six repeated pad groups and is also written into the
            // model's Rows, Cols and offsets.
            PCBGridAnalysisResult grid = connector.AnalizePanelizedDesign();
            Assert.Equal(new[] { 2, 3 }, new[] { grid.Rows, grid.Cols });
            Assert.Equal(new[] { 2.0, 3, 1000, 1000 }, new[] { model.Rows, model.Cols, model.OffsetX, model.OffsetY });
            FloatRectangle board = model.SinglePcbArea, pads = connector.GetSolderMaskBoundingBox();
            Assert.Equal(new[] { 0m, 0m, 1000m, 1000m }, new[] { board.X, board.Y, board.Width, board.Height });
            // In mils: the lowest pad corner is 270 - 10 = 260, the right edge is 730 + 2000 + 10
            // = 2740, so the width is 2740 - 260 = 2480, and the top edge is 730 + 1000 + 10 =
            // 1740, so the height is 1480.
            Assert.Equal(new[] { 260m, 260m, 2480m, 1480m }, new[] { pads.X, pads.Y, pads.Width, pads.Height });

            // The placements are 20 mil left of and 15 mil below the pads they belong to.
            foreach (var sc in model.SmartComponents.Values)
            {
                sc.PnpElement.LocationX = N(sc.PnpElement.D_LocationX - 20);
                sc.PnpElement.LocationY = N(sc.PnpElement.D_LocationY - 15);
            }
            // Selects every top-mask pad and parses their centres, which become the targets the
            // placements are matched against.
            Selection.SelectLayer(cam, model.LayerNumbers.TopSolderMask, "New");
            List<PCBElementLocation> centres = Utility.ParseCenterElementLocation(Selection.GetElementSelectedCenter(cam, model.Units));
            // The offset found is the one that moves the shifted placements back onto the pads:
            // +20 in X and +15 in Y.
            MatchResult match = connector.AutoCalibrateXYData(centres);
            Assert.Equal(new[] { 20m, 15m }, new[] { match.Offset.OffsetX, match.Offset.OffsetY });
            SmartComponent r1 = model.SmartComponents["R1"];
            // Gives R1's corrected position, 300,300; from it each part gets one location per
            // board, one 1000 mil step a column and a row.
            connector.ReorganizeXYData("R1", (decimal)r1.PnpElement.D_LocationX + match.Offset.OffsetX, (decimal)r1.PnpElement.D_LocationY + match.Offset.OffsetY);
            // Every part now stands on each of the six boards, at its pads.
            Assert.Equal(new[] { "700 700", "1700 700", "2700 700", "700 1700", "1700 1700", "2700 1700" },
                model.SmartComponents["U1"].Locations.Select(l => N(l.D_LocationX) + " " + N(l.D_LocationY)));
        }

        [Fact]
        public void J22_APartThatFailsIsReportedAndMarkedWhereItStands()
        {
            connector.SetUpLayers(true);
            // X2's second placement holds a pad of C1, X2 being far from it: the conflict cannot be
            // solved on X2's first pad list, which is an error, and C1 gets no footprint.
            Add("X2", "OTHER", 2000, 2000, 0);
            SmartComponent x2 = model.SmartComponents["X2"];
            x2.Locations.Add(new PCBElementLocation { X = "600", Y = "360" });
            // X2's first pad list lies at 2000,2030, where the panel holds no pad.
            x2.Pads.Add(new List<PCBElement> { new PCBElement { centerX = "2000", centerY = "2030", layer = 2 } });
            x2.Pads.Add(new List<PCBElement> { new PCBElement { centerX = "600", centerY = "330", layer = 2 } });
            connector.AutoIdentifyMPNPads("CAP-100N", (level, message, detail) => log.Add(level + " " + message));
            // The failure is logged at ERROR level with the method name at the start of the
            // message.
            Assert.Contains(log, l => l.StartsWith("ERROR ExtractPads4ComponentMPN"));
            Assert.Empty(model.SmartComponents["C1"].Pads);

            // R2 is recorded at 45 degrees, so R1's footprint turned onto it finds no pads: R2's
            // spot and label stand at R2, none at R1.
            connector.AutoIdentifyMPNPads("RES-10K");
            // R2 is flagged as a CAM component and given 45 degrees before R1's footprint is
            // copied onto the parts sharing its part number.
            model.SmartComponents["R2"].IsCAMComponent = true;
            model.SmartComponents["R2"].PnpElement.Orientation = "45";
            connector.ConvertSimilarPartNumber(model.SmartComponents["R1"], 0, 0);
            Layer.MakeOnlyVisible(cam, model.LayerNumbers.TopComponent.ToString());
            Selection.SelectLayer(cam, model.LayerNumbers.TopComponent, "New");
            // The spot and label centres lie near R2's placement at 300,600; Distinct and sorting
            // make the check independent of the number of elements and their order.
            Assert.Equal(new[] { "300 598", "300 605" }, Utility.ParseCenterElementLocation(Selection.GetElementSelectedCenter(cam, model.Units))
                .Select(l => N(l.D_LocationX) + " " + N(l.D_LocationY)).Distinct().OrderBy(c => c));

            // C1 made from the outline, which holds no pads, is not recognised, and its row says so.
            Layer.SetVisibility(cam, 4, true);
            // Only the outline layer is selected, so the conversion finds no pads to build C1
            // from.
            Selection.SelectLayer(cam, 4, "New");
            Assert.False(connector.ConvertPad2Component(model.SmartComponents["C1"], 0, 0, false, false));
            Assert.Equal("Not Identified", connector.CurrentWorkingArea.ListComponents.Single(r => r.ReferenceDesignator == "C1").Identified);
        }

        [Fact]
        public void ErrorPaths_NoPadsUnderAPartEmptyBomSizeSharedPadsUnknownPart()
        {
            connector.SetUpLayers(true);
            PCBLayer n = model.LayerNumbers;
            Add("D1", "LED-RED", 1500, 1500, 0);
            // D2 at 1500,1600 is as empty of pads as D1 at 1500,1500.
            Add("D2", "LED-RED", 1500, 1600, 0);
            connector.RebuildIndexAlgorithm();
            connector.AutoIdentifyMPNPads("LED-RED");
            connector.AutoIdentifySmartComponentPads(model.SmartComponents["D1"]);
            Assert.Empty(model.SmartComponents["D1"].Pads);
            Assert.Empty(model.SmartComponents["D2"].Pads);
            // No spot, label or highlight was drawn for the parts without pads, on the component
            // layer or on the three highlight layers.
            Assert.Equal(0, Count(n.TopComponent) + Count(n.HighlightedPad) + Count(n.HighlightedPad + 1) + Count(n.HighlightedPad + 2));

            // Without a BOM width C1 has no body to search, so neither call binds pads to it.
            model.SmartComponents["C1"].BomElement.Width = "";
            connector.AutoIdentifyMPNPads("CAP-100N");
            connector.AutoIdentifySmartComponentPads(model.SmartComponents["C1"]);
            Assert.Empty(model.SmartComponents["C1"].Pads);

            // A through-hole part with no placement gets no pads, the others theirs.
            Add("R3", "RES-10K", 0, 0, 0);
            model.SmartComponents["R3"].Locations.Clear();
            model.SmartComponents["R3"].BomElement.SolderingTech = "THT";
            connector.RebuildIndexAlgorithm();
            connector.AutoIdentifyMPNPads("RES-10K");
            Assert.Empty(model.SmartComponents["R3"].Pads);
            // X1 stands exactly on R1, at 300,300, so its search finds R1's two pads.
            Add("X1", "RES-ALT", 300, 300, 0);
            connector.AutoIdentifySmartComponentPads(model.SmartComponents["X1"]);
            // Pads that R1 holds already are X1's too, marked as shared.
            Assert.True(model.SmartComponents["X1"].Conflict);
            Assert.Equal(new[] { "270 300", "330 300" }, PadCentres("X1"));
            // Every pad of X1 is flagged as shared, not just the first list.
            Assert.All(model.SmartComponents["X1"].AllPads, p => Assert.True(p.hasConflict));

            // An unknown part leaves the XY data as they are.
            connector.ReorganizeXYData("X9", 0, 0);
            // R1 still has a single location at 300, untouched by the call for X9.
            Assert.Equal(300, model.SmartComponents["R1"].Locations.Single().D_LocationX);
        }
    }
}
