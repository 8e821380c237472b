/*
 * Turns SmartComponents, which are placement records, into CAM components on a layered CAM
 * document by driving the Layer, Selection, Tool and Display calls on the shared CAMObject. Pads
 * are found by drawing a body-sized polygon at a component's first location and intersecting it
 * with the pad layer, then copied to every panel location. An MPN's pads are copied to the
 * highlighted pad layer and converted there, and components that stay unconverted get a spot
 * instead. Most steps switch the current layer, visibility and selection, and many note a layer's
 * visibility to restore it afterwards. PreProcessComponentsFromScratch records the view that
 * PostProcessComponentsFromScratch restores, so the two run in that order.
 */
using CAMIntegration;
using CustomWidgets;
using TELLERAFileSystem;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;


namespace TELLERAConnectorLibrary
{
    public partial class TELLERAConnector
    {
        /// <summary>
        /// Rebuilds one component in three stages: its copies on the smart and real layers are
        /// deleted, its pads are copied again from the pad layer to the highlighted layer, and they
        /// are converted there. IsCAMComponent is cleared first, so it ends true only when that
        /// conversion succeeds.
        /// </summary>
        private void RegenerateComponentFootprint(SmartComponent smartComponent)
        {
            smartComponent.IsCAMComponent = false;

            // Side 1 maps to the top layer and -1 to the bottom layer; any other side gives layer
            // 0.
            var smartLayerNumber = (smartComponent.PnpElement.ISide == 1) ? GetTopComponentLayerNumber()
                 : (smartComponent.PnpElement.ISide == -1) ? GetBottomComponentLayerNumber() : 0;

            //Enable Smart Layer
            var isSmartLayerVisible = Layer.IsVisible(CAMObject, smartLayerNumber);
            // The smart layer is shown for the deletion and stays visible until the end of the
            // method, where its earlier state is restored.
            Layer.SetVisibility(CAMObject, smartLayerNumber, true);

            //Select components from smart layer
            Layer.SetCurrent(CAMObject, smartLayerNumber);
            // Only this component is passed, so the deletion that follows targets its copy on the
            // current layer.
            SelectComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent }, false);

            //delete selected components from smart layer
            Selection.DeleteSelected(CAMObject);

            var realLayerNumber = (smartComponent.PnpElement.ISide == 1) ? GetTopVisibleLayerNumber()
                : (smartComponent.PnpElement.ISide == -1) ? GetBottomVisibleLayerNumber() : 0;

            // Visibility is noted so that the real layer can be hidden again straight after its
            // deletion.
            var isVisible = Layer.IsVisible(CAMObject, realLayerNumber);

            if (!isVisible)
            {
                Layer.SetVisibility(CAMObject, realLayerNumber, true);
            }

            //Select components from real layer
            Layer.SetCurrent(CAMObject, realLayerNumber);
            SelectComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent }, false);

            //delete selected components from real layer
            Selection.DeleteSelected(CAMObject);

            if (!isVisible)
            {
                Layer.SetVisibility(CAMObject, realLayerNumber, false);
            }

            //remove unused packages
            Tool.RemoveUnusedPackages(CAMObject);

            //Get new Pad Layer
            var padLayerNumber = GetPadComponentLayer(smartComponent.PnpElement.ISide);
            // The pad layer is shown only while its pads are selected and copied.
            var isPadLayerVisible = Layer.IsVisible(CAMObject, padLayerNumber);
            if (!isPadLayerVisible)
            {
                Layer.SetVisibility(CAMObject, padLayerNumber, true);
            }

            //Select Pad Layer
            Layer.SetCurrent(CAMObject, padLayerNumber);
            SelectPadComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent }, true);

            //Replicate Pad Layer To highlighted pad layer
            Tool.ReplicateSelected(CAMObject, GetHighlightedPadLayerNumber());
            // The highlighted pad layer becomes current, so the conversion below works on the
            // copied pads and not the originals.
            Layer.SetCurrent(CAMObject, GetHighlightedPadLayerNumber());

            if (!isPadLayerVisible)
            {
                Layer.SetVisibility(CAMObject, padLayerNumber, false);
            }

            //select the pad layer
            Selection.SelectLayer(CAMObject, GetHighlightedPadLayerNumber(), "New");
            // The pin-1 marker sits at the first location plus the pin-1 offset. Example: location
            // (10, 20) with offsets (0.5, -0.3) marks (10.5, 19.7). When both offsets are zero, no
            // marker is shown.
            if ((smartComponent.DeltaXPin1 != 0) || (smartComponent.DeltaYPin1 != 0))
            {
                Tool.ShowMarker(CAMObject, (smartComponent.FirstLocation.D_LocationX + smartComponent.DeltaXPin1).ToString(),
                   (smartComponent.FirstLocation.D_LocationY + smartComponent.DeltaYPin1).ToString(), CurrentModel.Units);
            }

            // On success the component is flagged and replicated; on failure the selection on the
            // highlighted layer, which holds the copied pads, is deleted.
            if (ConvertOneFootprintToComponent(smartComponent.ReferenceDesignator))
            {
                if (!smartComponent.IsCAMComponent)
                {
                    smartComponent.IsCAMComponent = true;
                }


                ReplicateSmartComponent(smartComponent);
            }
            else
            {
                Selection.DeleteSelected(CAMObject);
            }

            //restore visible status for smart layer
            if (!isSmartLayerVisible)
            {
                // Only the smart layer's visibility is restored; the current layer is left at the
                // highlighted pad layer.
                Layer.SetVisibility(CAMObject, smartLayerNumber, false);
            }

        }

        /// <summary>
        /// Turns each selected element center into a pad by picking the closest element at that
        /// point again. Two centers that resolve to the same element, compared by their string
        /// form, add it only once. The list is filled in place.
        /// </summary>
        private void BindSelectedElementsAsComponentPads(List<PCBElementLocation> elements, List<PCBElement> padList, string RefDes)
        {
            foreach (var loc in elements)
            {
                // Each pick starts a new selection, so the original selection is gone after the
                // first iteration; this is why BindPadsToComponent reads all centers before
                // calling here.
                var pad = ExtractPADElementOnXY(RefDes, Utility.ConvertString2Double(loc.X), Utility.ConvertString2Double(loc.Y));
                if (padList.Where(tmp => tmp.ToString() == pad.ToString()).Count() == 0)
                {
                    padList.Add(pad);
                }
            }
        }

        /// <summary>
        /// Picks the element closest to (x, y) and returns it as a pad of RefDes, sized by its
        /// extents, as ExtractPads4ComponentMPN reads a pad.
        /// </summary>
        private PCBElement ExtractPADElementOnXY(string RefDes, double x, double y)
        {
            Selection.SelectClosest(CAMObject, "New", x, y, false, false, CurrentModel.Units);
            var prop = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
            // Width and length are the absolute extents of the selection. Example: a pad from (1,
            // 2) to (3, 2.5) gives width 2 and length 0.5.
            return new PCBElement
            {
                refDes = RefDes,
                centerX = prop.CenterX,
                centerY = prop.CenterY,
                dCode = prop.DCode,
                type = prop.Type,
                d_width = Math.Abs(Utility.ConvertString2Double(prop.X2) - Utility.ConvertString2Double(prop.X1)),
                d_lenght = Math.Abs(Utility.ConvertString2Double(prop.Y2) - Utility.ConvertString2Double(prop.Y1))
            };
        }

        /// <summary>
        /// The pads isolated on tmpLayer become the pads of the first location; every location
        /// gets them at the same offsets, on sourceLayer, as in AddPads2SmartComponent. The
        /// scratch layer is emptied afterwards.
        /// </summary>
        private void BindPadsToComponent(SmartComponent smartComponent, int tmpLayer, int sourceLayer)
        {
            // The whole scratch layer is selected, so anything else left on it would be bound as a
            // pad too.
            Selection.SelectLayer(CAMObject, tmpLayer, "New");
            var padList = new List<PCBElement>();
            // Centers are read once before Clear, and each one is then picked again to get its
            // size, D-code and type.
            BindSelectedElementsAsComponentPads(Utility.ParseCenterElementLocation(Selection.GetElementSelectedCenter(CAMObject, CurrentModel.Units)), padList, smartComponent.ReferenceDesignator);
            Selection.Clear(CAMObject);
            Layer.RestoreLayer(CAMObject, tmpLayer);

            // Pads gets one list per location, in the order of Locations, and is appended to, so
            // the caller clears it first. Example: first location (10, 10), a pad at (11, 10.5)
            // and a location at (60, 10) give a pad at (61, 10.5); at the first location the pad
            // stays where it was found.
            foreach (var location in smartComponent.Locations)
            {
                smartComponent.Pads.Add(padList.Select(pad => new PCBElement
                {
                    refDes = pad.refDes,
                    centerX = (location.D_LocationX + pad.d_centerX - smartComponent.FirstLocation.D_LocationX).ToString(),
                    centerY = (location.D_LocationY + pad.d_centerY - smartComponent.FirstLocation.D_LocationY).ToString(),
                    layer = sourceLayer,
                    dCode = pad.dCode,
                    type = pad.type,
                    d_width = pad.d_width,
                    d_lenght = pad.d_lenght
                }).ToList());
            }
        }

        /// <summary>
        /// A pad that another component holds at the same place is marked as a conflict, and so
        /// is the component.
        /// </summary>
        private void CheckPadConflict(SmartComponent smartComponent)
        {
            // Each pad's flag is overwritten, but Conflict is only raised here and never lowered;
            // AutoIdentifySmartComponentPads resets it beforehand. Every pad is compared with
            // every pad of every other component.
            foreach (var pad in smartComponent.AllPads)
            {
                pad.hasConflict = CurrentModel.SmartComponents.Values.Any(sc => sc != smartComponent && sc.AllPads.Any(p => Utility.AreSamePadLocation(p, pad)));
                smartComponent.Conflict |= pad.hasConflict;
            }
        }

        /// <summary>
        /// For a through-hole part, collects what lies on the opposite side's pad layer under its
        /// first-location pads and appends those points to ExcludedThtPads. Nothing is removed from
        /// that list, so repeated calls add the points again.
        /// </summary>
        private void ExcludePadsFromThtComponents(SmartComponent smartComponent)
        {
            // A part with no pad list has no pads to look under.
            if (smartComponent.BomElement?.SolderingTech == "THT" && smartComponent.Pads.Count > 0)
            {
                // Multiplying the side by -1 picks the opposite side; a layer number of 0 or less
                // skips the lookup.
                var otherLayerNumber = GetPadComponentLayer(smartComponent.PnpElement.ISide * -1);
                if (otherLayerNumber > 0)
                {
                    var isTmpPadLayerVisible = Layer.IsVisible(CAMObject, otherLayerNumber);
                    var firstPad = smartComponent.Pads.FirstOrDefault();
                    // Only the first location's pads are used, and each point is added to the
                    // running selection.
                    foreach (var f in firstPad)
                    {
                        VM_SelectOnXY("Add", f.d_centerX, f.d_centerY, otherLayerNumber, 0);
                    }

                    // Each selected element contributes its X, Y and layer number.
                    var otherLayerPadLocations = Selection.GetXYDataOfSelectedElements(CAMObject, this.CurrentModel.Units).
                         Select(t => new PCBElementLocation
                         {
                             X = t.Item1,
                             Y = t.Item2,
                             LayerNumber = t.Item3
                         }).ToList();

                    foreach (var tpl in otherLayerPadLocations.ToList())
                    {
                        CurrentModel.ExcludedThtPads.Add(tpl);
                    }

                    if (!isTmpPadLayerVisible)
                    {
                        Layer.SetVisibility(CAMObject, otherLayerNumber, false);
                    }

                }
            }

        }

        /// <summary>
        /// Places a spot for every component not yet converted that sits on side 1 or -1, at its
        /// first location on the highlighted pad layer, and then replicates it as for converted
        /// parts. Components on other sides are skipped, and an empty set returns at once.
        /// </summary>
        public void AddCustomSpotUnidentifiedSmartComponents(int PROCESS_STEPS = 0, string title = "", Action<string, string, int, string> progressCallback = null)
        {
            var noCadComponents = CurrentModel.SmartComponents.Values.Where(sc => !sc.IsCAMComponent).
                ToList();

            if (noCadComponents.Count == 0)
            {
                return;
            }

            foreach (var smartComponent in noCadComponents)
            {
                if ((smartComponent.PnpElement.ISide == 1) || (smartComponent.PnpElement.ISide == -1))
                {
                    if (progressCallback != null)
                    {
                        // Every component reports the same progress value, step 4 of
                        // PROCESS_STEPS.
                        progressCallback(title, "Identifying " + smartComponent.ReferenceDesignator + " smart component", CalculateProgress(4, PROCESS_STEPS), "SMARTIFY");
                    }
                    // The side is known to be 1 or -1 here, so the bottom layer stands for -1.
                    var realLayerNumber = (smartComponent.PnpElement.ISide == 1) ? GetTopVisibleLayerNumber()
                                   : GetBottomVisibleLayerNumber();
                    AddCustomComponentSpot(smartComponent.FirstLocation.D_LocationX, smartComponent.FirstLocation.D_LocationY, smartComponent.ReferenceDesignator,
                       GetHighlightedPadLayerNumber(), CurrentModel.UNDISCOVERED_SPOT_HEIGHT, realLayerNumber);

                    // The whole highlighted layer is selected so that ReplicateSmartComponent
                    // receives the spot just added.
                    Selection.SelectLayer(CAMObject, GetHighlightedPadLayerNumber(), "New");
                    ReplicateSmartComponent(smartComponent);
                }

            }

        }

        /// <summary>
        /// Converts the components of one MPN, top side first, then bottom. Components whose side
        /// is neither 1 nor -1 are left out, and an MPN with no components does nothing.
        /// </summary>
        public void MakeMpnSmart(string mpn)
        {
            var mpnComponents = GetSmartComponentsByMpn(mpn);
            if (mpnComponents.Count == 0) { return; }

            MakeComponentsSmart(1, mpnComponents.Where(sc => sc.PnpElement.ISide == 1).ToList());
            MakeComponentsSmart(-1, mpnComponents.Where(sc => sc.PnpElement.ISide == -1).ToList());

        }

        /// <summary>
        /// Only the side's pad layer and the highlighted pad layer are shown while the list is
        /// converted one component at a time. An empty list leaves visibility untouched.
        /// </summary>
        public void MakeComponentsSmart(int side, List<SmartComponent> scList)
        {
            if (scList.Count > 0)
            {
                Layer.MakeOnlyVisible(CAMObject, GetPadComponentLayer(side) + ", " + GetHighlightedPadLayerNumber());

                foreach (var smartComponent in scList)
                {
                    // Clearing first keeps the previous component's selection out of the copy.
                    Selection.Clear(CAMObject);
                    Layer.SetCurrent(CAMObject, GetPadComponentLayer(side));
                    SelectPadComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent }, true);
                    Tool.ReplicateSelected(CAMObject, GetHighlightedPadLayerNumber());

                    Layer.SetCurrent(CAMObject, GetHighlightedPadLayerNumber());

                    // The whole highlighted layer is selected. This is the copy just made, as long
                    // as the previous component's copy was converted or deleted.
                    Selection.SelectLayer(CAMObject, GetHighlightedPadLayerNumber(), "New");

                    if ((smartComponent.DeltaXPin1 != 0) || (smartComponent.DeltaYPin1 != 0))
                    {
                        Tool.ShowMarker(CAMObject, (smartComponent.FirstLocation.D_LocationX + smartComponent.DeltaXPin1).ToString(),
                            (smartComponent.FirstLocation.D_LocationY + smartComponent.DeltaYPin1).ToString(), CurrentModel.Units);
                    }

                    // A failed conversion deletes the selected copy from the highlighted layer
                    // before the next component.
                    if (ConvertOneFootprintToComponent(smartComponent.ReferenceDesignator))
                    {
                        if (!smartComponent.IsCAMComponent)
                        {
                            smartComponent.IsCAMComponent = true;
                        }

                        ReplicateSmartComponent(smartComponent);
                    }
                    else
                    {
                        Selection.DeleteSelected(CAMObject);
                    }
                }

            }
        }

        /// <summary>
        /// Runs MakeMpnSmart for each MPN whose first matching component already has pads, then
        /// adds spots for the components that stayed unconverted.
        /// </summary>
        public void MakeAllComponentsSmart(int PROCESS_STEPS = 0, string title = "",
                     Action<string, string, int, string> progressCallback = null,
                     Action<string, string, string> logCallback = null)
        {
            try
            {
                var currentPrg = 0;
                var mpnList = GetAllManufacturerPartNo();

                // Progress share of one MPN inside this phase. Example: 6 steps and 10 MPNs give
                // 100/6/10, about 1.67 per MPN. With zero steps the share is 0, as
                // CalculateProgress then reports 100; an empty list never uses it.
                var single_step = PROCESS_STEPS == 0 ? 0 : (double)100 / PROCESS_STEPS / mpnList.Count;

                //create pad list from not discovered components
                foreach (var MPN in mpnList)
                {
                    currentPrg++;

                    try
                    {
                        // Progress starts at step 4 and grows by one MPN share per iteration.
                        // Example: with 6 steps and 10 MPNs, step 4 is 400 / 6 = 66 in integer
                        // division, and the third MPN gets 66 + 3 × 1.667 = 71.0, truncated to 71.
                        var calculatedProgress = (int)(CalculateProgress(4, PROCESS_STEPS) + (single_step * currentPrg));

                        // Matching is on Internal_PN, ignoring case, among components whose
                        // ManufacturerPartNo is set, and only the first match's pad count decides.
                        // When nothing matches, FirstOrDefault yields null, the Pads access
                        // throws, and the inner catch logs it before moving to the next MPN.
                        if (!string.IsNullOrEmpty(MPN) && CurrentModel.SmartComponents.Values.FirstOrDefault(sc => sc.BomElement is not null &&
                                   !string.IsNullOrEmpty(sc.BomElement.ManufacturerPartNo)
                                   && string.Equals(sc.BomElement.Internal_PN, MPN, StringComparison.OrdinalIgnoreCase)).Pads.Count > 0)
                        {
                            if (progressCallback != null)
                            {
                                progressCallback(title, "Converting " + MPN + " to smart components", calculatedProgress, "SMARTIFY");
                            }

                            MakeMpnSmart(MPN);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Each MPN has its own catch, so one failure is logged and the remaining
                        // MPNs still run.
                        if (logCallback != null) { logCallback("ERROR", "MakeComponentsSmartBoosted: " + ex.Message, ex.StackTrace); }
                    }
                }

                // Spots are added without progress reports, since no callback is passed.
                AddCustomSpotUnidentifiedSmartComponents(0, "", null);

                //re sync not found componentes coordenates
                if (progressCallback != null)
                {
                    progressCallback(title, "Sync Components", CalculateProgress(5, PROCESS_STEPS), "SMARTIFY");
                }
            }
            catch (Exception ex)
            {
                // An error outside the per-MPN loop, such as one raised while reading the MPN
                // list, ends the whole pass.
                if (logCallback != null) { logCallback("ERROR", "MakeComponentsSmartBoosted: " + ex.Message, ex.StackTrace); }
            }
        }

        /// <summary>
        /// Returns the percent of totalSteps reached at currentStep, using integer division.
        /// Example: step 5 of 6 gives 500 / 6 = 83. Zero steps report 100, which avoids dividing by
        /// zero.
        /// </summary>
        public int CalculateProgress(int currentStep, int totalSteps)
        {
            if (totalSteps == 0)
            {
                return 100;
            }
            else
            {
                return (currentStep * 100) / totalSteps;
            }
        }

        /// <summary>
        /// Decides whether the board is a panel by analysing the centers of the solder mask
        /// elements. It stores rows, columns, offsets and one board's area in CurrentModel, and a
        /// null analysis result is taken as a single board.
        /// </summary>
        public PCBGridAnalysisResult AnalizePanelizedDesign()
        {
            PCBGridAnalysisResult gridResult = null;

            // The top solder mask is used if any component is on the top side, the bottom one if
            // only bottom components exist, and layer 0 otherwise.
            var solderMaskLayerNumber = CurrentModel.SmartComponents.Any(x => x.Value.PnpElement.ISide == 1) ? GetTopSolderMaskLayer() :
                CurrentModel.SmartComponents.Any(x => x.Value.PnpElement.ISide == -1) ? GetBottomSolderMaskLayer() : 0;

            var isSolderMaskLayerVisible = Layer.IsVisible(CAMObject, solderMaskLayerNumber);

            if (!isSolderMaskLayerVisible)
            {
                Layer.SetVisibility(CAMObject, solderMaskLayerNumber, true);
            }

            Selection.SelectLayer(CAMObject, solderMaskLayerNumber, "New");

            // Every element on the solder mask layer contributes its center to the grid analysis.
            gridResult = PCBGrid.AnalyzeGridAuto(Utility.ParseCenterElementLocation(Selection.GetElementSelectedCenter(CAMObject, CurrentModel.Units)), 0);

            if (gridResult == null)
            {
                this.CurrentModel.Rows = 1;
                this.CurrentModel.Cols = 1;
                this.CurrentModel.OffsetX = 0;
                this.CurrentModel.OffsetY = 0;
                // Without a grid, the single board area is the solder mask bounding box.
                this.CurrentModel.SinglePcbArea = GetSolderMaskBoundingBox();

                Selection.Clear(CAMObject);

                if (!isSolderMaskLayerVisible)
                {
                    Layer.SetVisibility(CAMObject, solderMaskLayerNumber, false);
                }

            }
            else
            {
                this.CurrentModel.Rows = gridResult.Rows;
                this.CurrentModel.Cols = gridResult.Cols;
                this.CurrentModel.OffsetX = gridResult.OffsetX;
                this.CurrentModel.OffsetY = gridResult.OffsetY;
                this.CurrentModel.SinglePcbArea = gridResult.MasterCell.BoundingBox;

                // When the master cell has centers, the stored area is moved so that it is centred
                // on the elements inside a window around that cell.
                if (gridResult.MasterCell.Centers.Count > 0)
                {
                    //Get selection EX
                    Layer.SetCurrent(CAMObject, solderMaskLayerNumber);

                    // The window starts 1 mm, converted to model units, left of and below the cell
                    // corner and keeps the cell's width and height, so it is shifted rather than
                    // enlarged.
                    Selection.SelectEX(CAMObject, "New", (double)gridResult.MasterCell.BoundingBox.X -
                        Utility.MeasurementUnit_ConvertValue(1.0, "mm", this.CurrentModel.Units),
                        (double)gridResult.MasterCell.BoundingBox.Y -
                        Utility.MeasurementUnit_ConvertValue(1.0, "mm", this.CurrentModel.Units),
                        (double)gridResult.MasterCell.BoundingBox.X -
                        Utility.MeasurementUnit_ConvertValue(1.0, "mm", this.CurrentModel.Units) +
                        (double)gridResult.MasterCell.BoundingBox.Width,
                        (double)gridResult.MasterCell.BoundingBox.Y -
                        Utility.MeasurementUnit_ConvertValue(1.0, "mm", this.CurrentModel.Units) +
                        (double)gridResult.MasterCell.BoundingBox.Height, CurrentModel.Units);

                    var props = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

                    // Only X and Y change: the new corner is the selection center minus half the
                    // cell size. Example: a center at (50, 40) with a 30 × 20 cell gives the
                    // corner (35, 30).
                    this.CurrentModel.SinglePcbArea.X = Utility.ConvertString2Decimal(props.CenterX, 6) - (gridResult.MasterCell.BoundingBox.Width / 2);
                    this.CurrentModel.SinglePcbArea.Y = Utility.ConvertString2Decimal(props.CenterY, 6) - (gridResult.MasterCell.BoundingBox.Height / 2);
                }

                Selection.Clear(CAMObject);

                if (!isSolderMaskLayerVisible)
                {
                    Layer.SetVisibility(CAMObject, solderMaskLayerNumber, false);
                }
            }

            return gridResult;
        }

        /// <summary>
        /// Matches the given points to the PnP locations of components whose reference starts with
        /// the letter C or R alone, ignoring case. "C12" and "r3" count, while "CR1" and "U5" do
        /// not.
        /// </summary>
        public MatchResult AutoCalibrateXYData(List<PCBElementLocation> points)
        {
            var regex = new Regex(@"^[A-Za-z]+");
            var realPoints = CurrentModel.SmartComponents.Where((kvp) =>
            {
                var match = regex.Match(kvp.Key);
                if (!match.Success) return false;

                var prefix = match.Value.ToUpperInvariant();
                return prefix == "C" || prefix == "R";
            }).Select(kvp => kvp.Value.PnpElement).ToList();

            // The three tolerances are 0.5 mm, 10 mm and 0.08 mm converted into the model's units
            // and passed in that order, with an angle tolerance of 6.
            return PCBGrid.CalibratePnPLocations(points, realPoints, (decimal)(Utility.MeasurementUnit_ConvertValue(0.5, "mm", this.CurrentModel.Units)),
                (decimal)(Utility.MeasurementUnit_ConvertValue(10, "mm", this.CurrentModel.Units)),
                (decimal)(Utility.MeasurementUnit_ConvertValue(0.08, "mm", this.CurrentModel.Units)), matchAngleTol: 6);
        }

        /// <summary>
        /// Shifts every component by the amount that moves RefDes0's PnP point to (X0, Y0), then
        /// rebuilds its Locations as a Rows × Cols grid. An unknown RefDes0 changes nothing.
        /// </summary>
        public void ReorganizeXYData(string RefDes0, decimal X0, decimal Y0)
        {
            if (CurrentModel.SmartComponents.ContainsKey(RefDes0))
            {
                var sc0 = CurrentModel.SmartComponents[RefDes0];
                // PnpElement itself is not moved, so calling again with the same anchor gives the
                // same result.
                var deltaX0 = (double)X0 - sc0.PnpElement.D_LocationX;
                var deltaY0 = (double)Y0 - sc0.PnpElement.D_LocationY;

                foreach (var sc in CurrentModel.SmartComponents.Values)
                {
                    var originalX = sc.PnpElement.D_LocationX + deltaX0;
                    var originalY = sc.PnpElement.D_LocationY + deltaY0;

                    // Locations are rebuilt row by row, with columns innermost. Example: delta (2,
                    // 0), a component at (30, 40), 2 rows, 3 columns and offsets 50 and 60 give
                    // (32, 40), (82, 40), (132, 40), then (32, 100), (82, 100), (132, 100). Zero
                    // rows or columns leave the list empty.
                    sc.Locations.Clear();
                    for (int row = 0; row < CurrentModel.Rows; row++)
                    {
                        for (int col = 0; col < CurrentModel.Cols; col++)
                        {
                            var loc = new PCBElementLocation();
                            loc.X = Utility.ConvertDouble2String(originalX + CurrentModel.OffsetX * col, 8);
                            loc.Y = Utility.ConvertDouble2String(originalY + CurrentModel.OffsetY * row, 8);
                            // Every location takes the pad layer of the component's side.
                            loc.LayerNumber = GetPadComponentLayer(sc.PnpElement.ISide);
                            sc.Locations.Add(loc);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Finds the pads under one component. Its BOM body size is drawn as a frame at the first
        /// location, the frame becomes a polygon on a scratch layer, and that polygon is
        /// intersected with the pad layer. Found pads are copied to a second scratch layer and
        /// bound to every location. Pads and Conflict are reset first, so a zero width or length,
        /// or no pad layer, leaves the component with no pads.
        /// </summary>
        public void AutoIdentifySmartComponentPads(SmartComponent smartComponent)
        {
            double component_width = Utility.ConvertString2Double(smartComponent.BomElement.Width);
            double component_length = Utility.ConvertString2Double(smartComponent.BomElement.Lenght);

            var padLayer = GetPadComponentLayer(smartComponent.PnpElement.ISide);
            // GetNextAvailableLayerNumber gives the layer for the pad copy, and the layer after it
            // holds the polygon.
            var temporalPolygonLayer = GetNextAvailableLayerNumber();
            smartComponent.Conflict = false;
            smartComponent.Pads.Clear();


            if ((component_width != 0) && (component_length != 0) && (padLayer > 0))
            {

                try
                {
                    // Only exactly 90 and 270 swap the sides; every other angle keeps the BOM
                    // width along X.
                    if ((smartComponent.PnpElement.D_Orientation == 90) || (smartComponent.PnpElement.D_Orientation == 270))
                    {
                        var tmp = component_width;
                        component_width = component_length;
                        component_length = tmp;
                    }


                    // Example: a 2 × 1 body at 90 degrees located at (10, 20) becomes 1 × 2 and
                    // gives a frame from (9.5, 19) to (10.5, 21).
                    var lx = smartComponent.FirstLocation.D_LocationX - (component_width / 2.0);
                    var ly = smartComponent.FirstLocation.D_LocationY - (component_length / 2.0);
                    var rx = smartComponent.FirstLocation.D_LocationX + (component_width / 2.0);
                    var ry = smartComponent.FirstLocation.D_LocationY + (component_length / 2.0);

                    Display.DrawFrame(CAMObject, lx, ly, rx, ry, CurrentModel.Units);

                    // Only the two scratch layers and the pad layer are shown, so the frame, the
                    // selections and the intersection see nothing else.
                    Layer.MakeOnlyVisible(CAMObject, (temporalPolygonLayer + 1).ToString() + ", " + temporalPolygonLayer.ToString() + ", " + padLayer.ToString());
                    Layer.SetCurrent(CAMObject, temporalPolygonLayer + 1);


                    Display.SetPolygonsVisibility(CAMObject, true);
                    Display.SetTracesVisibility(CAMObject, false);

                    //Create polygon on frame
                    Tool.InsertPoligonOnFrame(CAMObject);

                    if (Display.IsFrameVisible(CAMObject))
                    {
                        Display.SetFrameVisibility(CAMObject, false);
                    }

                    // The polygon is selected first, and the pad layer is then added with other
                    // layers allowed in the selection.
                    Selection.SelectLayer(CAMObject, temporalPolygonLayer + 1, "New");

                    Display.SetPolygonsVisibility(CAMObject, false);
                    Layer.OnlyCurrentLayer(CAMObject, false);
                    //now select on the pad layer
                    Selection.SelectLayer(CAMObject, padLayer, "Add");

                    // Set Polygons Visible
                    Display.SetPolygonsVisibility(CAMObject, true);

                    //Set the temporal polygon layer as current
                    Layer.SetCurrent(CAMObject, temporalPolygonLayer);

                    //make an intersection of pad layer with temporal poligon layer

                    // If exactly the pad is inside the virtual component
                    var count = Selection.SelectByIntersection(CAMObject, padLayer, (temporalPolygonLayer + 1), 0, CurrentModel.Units);
                    // If exactly the pad is outside the virtual component. Or whether the virtual component is smaller than the pad
                    if ((count == 0) || (count == -1))
                    {
                        // We increase the area of the virtual component
                        count = Selection.SelectByIntersection(CAMObject, padLayer, (temporalPolygonLayer + 1), 0.5, CurrentModel.Units);
                    }
                    // That there is no pad in the polygon.
                    if ((count == 0) || (count == -1))
                    {
                        // disabled visibility
                        Layer.RestoreLayer(CAMObject, temporalPolygonLayer + 1);
                    }

                    // A count of 0 or -1 after both tries means no pad was found, and the polygon
                    // layer has already been restored above.
                    Display.SetPolygonsVisibility(CAMObject, false);
                    Layer.OnlyCurrentLayer(CAMObject, true);

                    // Found pads are copied to the pad copy layer and the polygon layer is
                    // restored. Binding then reads the copy layer, and the conflict check comes
                    // last because it needs the pads bound.
                    if (count > 0)
                    {
                        Tool.ReplicateSelected(CAMObject, temporalPolygonLayer);
                        Layer.RestoreLayer(CAMObject, temporalPolygonLayer + 1);
                        Selection.Clear(CAMObject);
                        BindPadsToComponent(smartComponent, temporalPolygonLayer, padLayer);
                        CheckPadConflict(smartComponent);
                    }

                }
                catch
                {
                    // On any exception the polygon layer is restored and the error is not passed
                    // on; the component keeps whatever pads were bound.
                    Layer.RestoreLayer(CAMObject, temporalPolygonLayer + 1);
                }
                finally
                {
                    // Polygons and traces are shown again and the selection is cleared on success,
                    // on no pads and on failure alike.
                    Display.SetPolygonsVisibility(CAMObject, true);
                    Display.SetTracesVisibility(CAMObject, true);
                    Selection.Clear(CAMObject);
                }
            }

        }

        /// <summary>
        /// Zooms to the whole design and records that view in CurrentWorkingArea, which
        /// PostProcessComponentsFromScratch later restores. It then runs the optional import and
        /// rebuilds the index. Errors are logged, not thrown.
        /// </summary>
        public void PreProcessComponentsFromScratch(
            Action<string, string, string> logCallback = null,
            Action importGerber = null)
        {
            try
            {
                Display.ZoomAll(CAMObject, false);
                CurrentWorkingArea.Center = String.Join(", ", Display.GetViewCenter(CAMObject, CurrentModel.Units));
                CurrentWorkingArea.ZoomLevel = Utility.ConvertString2Double(Display.GetZoom(CAMObject));

                if (importGerber != null)
                {
                    importGerber();
                }

                this.RebuildIndexAlgorithm();

            }
            catch (Exception ex)
            {
                if (logCallback != null) { logCallback("ERROR", "PreProcessComponentsFromScratch: " + ex.Message, ex.StackTrace); }
            }
        }

        /// <summary>
        /// Under _syncLock, optionally identifies pads for each MPN, then converts the MPN if its
        /// first matching component has pads. The layer just below the highlighted pad layer is
        /// made current for the run and deleted afterwards.
        /// </summary>
        public void ProcessComponents(HashSet<string> mpnList,
             bool avoidFootprintIdentification,
             int ProgressSteps = 0, string title = "",
             Action<string, string, int, string> progressCallback = null,
             Action<string, string, string> logCallback = null)
        {
            try
            {
                lock (_syncLock)
                {
                    Layer.SetCurrent(CAMObject, (this.GetHighlightedPadLayerNumber() - 1));
                    Layer.SetVisibility(CAMObject, (this.GetHighlightedPadLayerNumber() - 1), true);

                    // This pad is placed before the loop on the layer that is deleted after it.
                    Tool.InsertPad(CAMObject, UNDISCOVERED_SPOT_DCODE,
                        0, 0, 0, 0, CurrentModel.Units);

                    foreach (var MPN in mpnList)
                    {
                        try
                        {
                            if (progressCallback != null)
                            {
                                progressCallback(title, "Processing components from: " + MPN,
                                    CalculateProgress(3, ProgressSteps), "PAD_EXTRACTION");
                            }

                            if (!avoidFootprintIdentification)
                            {
                                // With avoidFootprintIdentification set, pads that are already
                                // bound alone decide whether the MPN is converted.
                                AutoIdentifyMPNPads(MPN, logCallback);
                            }

                            // This is the same match as in MakeAllComponentsSmart, but here a
                            // missing match or null Pads skips the MPN instead of throwing.
                            var SC = CurrentModel.SmartComponents.Values.FirstOrDefault(sc => sc.BomElement is not null &&
                                   !string.IsNullOrEmpty(sc.BomElement.ManufacturerPartNo) && string.Equals(sc.BomElement.Internal_PN, MPN, StringComparison.OrdinalIgnoreCase));

                            if (SC != null)
                            {
                                if (SC.Pads?.Count > 0)
                                {
                                    MakeMpnSmart(MPN);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            if (logCallback != null) { logCallback("ERROR", "ProcessComponents: " + ex.Message, ex.StackTrace); }
                        }
                    }

                    // Runs after the loop even when MPNs failed, since each failure is caught
                    // inside the loop; an exception raised before the loop skips it.
                    Layer.Delete(CAMObject, this.GetHighlightedPadLayerNumber() - 1, false);

                }
            }
            catch (Exception ex)
            {
                if (logCallback != null) { logCallback("ERROR", "ProcessComponentsStep: " + ex.Message, ex.StackTrace); }
            }
        }

        /// <summary>
        /// Restores the zoom and view center recorded by PreProcessComponentsFromScratch, so that
        /// call must come first. It then saves the layer states, clears the highlight and fits the
        /// view to the board.
        /// </summary>
        public void PostProcessComponentsFromScratch(Action<string, string, string> logCallback = null)
        {
            try
            {
                Display.SetZoom(CAMObject, this.CurrentWorkingArea.ZoomLevel.ToString());
                Display.SetViewCenter(CAMObject, this.CurrentWorkingArea.Center, CurrentModel.Units);

                SaveOriginalLayerState();
                SaveCurrentLayerState();

                NoHighlightedComponent();

                AdjustZoomToPCB(false);
            }
            catch (Exception ex)
            {
                if (logCallback != null) { logCallback("ERROR", "PreProcessComponentsFromScratch: " + ex.Message, ex.StackTrace); }
            }
        }

        /// <summary>
        /// Runs the pad conversion pass, and with setupLayers also the layer setup and the smart
        /// layer pass. At the end, the layers visible at the start plus the top and bottom visible
        /// layers are the only ones shown.
        /// </summary>
        public void ProcessComponentsFromPadConversion(int group_by, bool setupLayers, string selectedVisibilityOption,
                    int PROCESS_STEPS = 0, string title = "",
                    Action<string, string, int, string> progressCallback = null,
                    Action<string, string, string> logCallback = null)
        {
            try
            {
                if (setupLayers)
                {
                    SetUpLayers(true);
                }

                // Visible layers are read before any pass changes them.
                string currentVisibleLayers = Layer.GetVisibleLayers(CAMObject, this.GetHighlightedPadLayerNumber());

                this.RebuildIndexAlgorithm();

                MakeAllComponentsSmart(PROCESS_STEPS, title, progressCallback, logCallback); //I
                if (setupLayers)
                {
                    // showProgress is true here, so the smart layer pass skips its own
                    // SetUpLayers(false).
                    ProcessComponentsFromSmartLayers(group_by, true, selectedVisibilityOption, PROCESS_STEPS, title, progressCallback, logCallback); //II
                }

                Layer.MakeOnlyVisible(CAMObject, currentVisibleLayers + ", " + this.GetTopVisibleLayerNumber().ToString() + ", " + this.GetBottomVisibleLayerNumber().ToString());
            }
            catch (Exception ex)
            {
                if (logCallback != null) { logCallback("ERROR", "ProcessComponentsFromPadConversion: " + ex.Message, ex.StackTrace); }
            }
        }

        /// <summary>
        /// Refreshes the component lists from the smart layers: it saves the layer state, rebuilds
        /// the index, groups the data items by group_by, clears all filters, reloads and repaints
        /// the visible components and sets layer visibility.
        /// </summary>
        public void ProcessComponentsFromSmartLayers(int group_by, bool showProgress, string selectedVisibilityOption,
                    int PROCESS_STEPS = 0, string title = "",
                    Action<string, string, int, string> progressCallback = null,
                    Action<string, string, string> logCallback = null)
        {
            try
            {
                this.SaveCurrentLayerState();

                if (!showProgress)
                {
                    SetUpLayers(false);
                }

                this.RebuildIndexAlgorithm();

                this.UpdateDataItems(group_by);

                // Progress is reported at steps 5 and 6 only when showProgress is set and a
                // callback is given.
                if (showProgress && progressCallback != null)
                {
                    if (progressCallback != null)
                    {
                        progressCallback(title, "Finishing Process", CalculateProgress(5, PROCESS_STEPS), "SMARTIFY");
                    }
                }

                CurrentFilterList.Clear();
                ReloadVisibleComponentsWithFilters();

                RepaintOnlyVisibleComponents(CurrentWorkingArea);

                // "ALL" in any casing, with or without surrounding spaces, selects true; every
                // other option gives false.
                ChangeComponentsVisibleLayersVisibility(selectedVisibilityOption.ToUpper().Trim().Equals("ALL"));

                if (showProgress && progressCallback != null)
                {
                    progressCallback(title, "Finishing Process", CalculateProgress(6, PROCESS_STEPS), "SMARTIFY");
                }
            }
            catch (Exception ex)
            {
                if (logCallback != null) { logCallback("ERROR", "ProcessComponentsFromPadConversion: " + ex.Message, ex.StackTrace); }
            }
        }

        /// <summary>
        /// Returns the axis-aligned box around a rectangle turned by angleDegrees about its own
        /// center, by rotating the four corners and taking their minimum and maximum. Example: (0,
        /// 0)-(4, 2) at 90 degrees has center (2, 1), and its corners go to (3, -1), (3, 3), (1,
        /// 3), (1, -1), so the box is (1, -1)-(3, 3).
        /// </summary>
        public static void GetRotatedBoundingBox(
            double lowerX, double lowerY, double upperX, double upperY, double angleDegrees,
            out double bboxLowerX, out double bboxLowerY, out double bboxUpperX, out double bboxUpperY)
        {

            var angleRad = angleDegrees * Math.PI / 180.0;
            var cos = Math.Cos(angleRad);
            var sin = Math.Sin(angleRad);

            var cx = (lowerX + upperX) * 0.5;
            var cy = (lowerY + upperY) * 0.5;

            double[] xs = new double[] { lowerX, upperX, upperX, lowerX };
            double[] ys = new double[] { lowerY, lowerY, upperY, upperY };

            // These start values let the first corner set all four bounds.
            bboxLowerX = double.MaxValue;
            bboxLowerY = double.MaxValue;
            bboxUpperX = double.MinValue;
            bboxUpperY = double.MinValue;

            for (var i = 0; i < 4; i++)
            {
                var dx = xs[i] - cx;
                var dy = ys[i] - cy;

                // This is the standard rotation, where positive angles turn counter-clockwise with
                // Y pointing up.
                var xr = dx * cos - dy * sin + cx;
                var yr = dx * sin + dy * cos + cy;

                if (xr < bboxLowerX) bboxLowerX = xr;
                if (yr < bboxLowerY) bboxLowerY = yr;
                if (xr > bboxUpperX) bboxUpperX = xr;
                if (yr > bboxUpperY) bboxUpperY = yr;
            }
        }	


    }
}
