using System;
using System.Collections.Generic;
using System.Linq;
using CAMIntegration;
using TELLERAFileSystem;

namespace TELLERAConnectorLibrary
{
    public partial class TELLERAConnector
    {
        /// <summary>
        /// Removes the CAM component or its spot for one reference designator. It only acts while
        /// something is selected, and it parks that selection on a scratch layer so the user's
        /// selection survives the deletion.
        /// </summary>
        public void DeleteCAMComponentIfExists(string refdes)
        {
            // An empty designator has no component to look up, so the method returns before the
            // dictionary access.
            if (refdes == "")
                return;
            var smartComponent = CurrentModel.SmartComponents[refdes];

            //Prevents affecting current user state.
            var currentLayer = Layer.GetCurrent(CAMObject);
            // The scratch layer sits one above the highlighted pad layer. It holds the user's
            // current selection until the end of the method.
            var temporalLayer = GetHighlightedPadLayerNumber() + 1;

            if (Selection.HasSomethingSelected(CAMObject))
            {
                var visibleLayers = GetVisibleLayers();
                // The selection must be moved away and cleared first. Otherwise the selections
                // made below for the deletion would mix with the user's items.
                Tool.TransferSelected(CAMObject, temporalLayer);
                Selection.Clear(CAMObject);
                Layer.Delete(CAMObject, GetHighlightedPadLayerNumber(), false);
                if (smartComponent.IsCAMComponent)
                {
                    // ISide 1 means top. Any other value is treated as bottom here.
                    if (smartComponent.PnpElement.ISide == 1)
                        Layer.SetCurrent(CAMObject, GetTopComponentLayerNumber());
                    else
                        Layer.SetCurrent(CAMObject, GetBottomComponentLayerNumber());

                    var currentLayerComponent = Layer.GetCurrent(CAMObject);
                    // Selects a 1.0 mm square around the component's first location on its
                    // component layer. What is selected there is what gets deleted.
                    VM_SelectOnXY("New", smartComponent.FirstLocation.D_LocationX, smartComponent.FirstLocation.D_LocationY, currentLayerComponent, 1.0);
                    Selection.DeleteSelected(CAMObject);
                    smartComponent.IsCAMComponent = false;
                }
                else
                {
                    //Get rid of Spot
                    var currentLayerNotComponent = (smartComponent.PnpElement.ISide == 1)
                        ? GetTopComponentLayerNumber()
                        : GetBottomComponentLayerNumber();
                    // A component that was never recognised exists only as spots. Those spots are
                    // removed from both the component layer and the visible layer of its side.
                    var currentVisibleLayer = (smartComponent.PnpElement.ISide == 1)
                        ? GetTopVisibleLayerNumber()
                        : GetBottomVisibleLayerNumber();
                    var currentLayerEditCompo = (smartComponent.PnpElement.ISide == 1)
                        ? GetTopHighlightedLayerNumber()
                        : GetBottomHighlightedLayerNumber();

                    //Selects layer for component selection w deletion
                    Layer.SetCurrent(CAMObject, currentLayerNotComponent);
                    Layer.SetVisibility(CAMObject, currentLayerNotComponent, true);
                    this.SelectSpotsFromCurrentLayer(new List<SmartComponent>() { smartComponent }, false);
                    Selection.DeleteSelected(CAMObject);

                    //Selects layer for Spot selection w deletion
                    Layer.SetCurrent(CAMObject, currentVisibleLayer);
                    Layer.SetVisibility(CAMObject, currentVisibleLayer, true);
                    this.SelectSpotsFromCurrentLayer(new List<SmartComponent>() { smartComponent }, false);
                    Selection.DeleteSelected(CAMObject);

                    Layer.SetCurrent(CAMObject, currentLayer);
                    Layer.SetVisibility(CAMObject, currentLayer, true);
                    Selection.SelectLayer(CAMObject, currentLayer, "New");
                }

                // Brings the parked selection back onto the original layer, restores the saved set
                // of visible layers and makes the original layer current again.
                Layer.SetCurrent(CAMObject, temporalLayer);
                Selection.SelectLayer(CAMObject, temporalLayer, "New");
                Layer.SetVisibility(CAMObject, temporalLayer, true);
                Tool.TransferSelected(CAMObject, currentLayer);
                Layer.MakeOnlyVisible(CAMObject, visibleLayers);
                Layer.SetVisibility(CAMObject, currentLayer, true);
                Layer.SetCurrent(CAMObject, currentLayer);
            }
        }

        /// <summary>
        /// Selects the items on sourceLayer that intersect a square of side offset (in mm) centred
        /// on X, Y. For example, offset 1.0 gives a frame from to X+0.5 mm, converted to
        /// the model's units, those of X and Y. mode "New" starts from an empty selection. Other
        /// modes first keep the existing selection on a scratch layer, and "Remove" then deletes
        /// the hit items from that kept set.
        /// </summary>
        public void VM_SelectOnXY(string mode, double X, double Y, int sourceLayer, double offset)
        {
            var visibleLayerRight = GetNextAvailableLayerNumber();
            // Two scratch layers are used: one receives the frame polygon and the one above it
            // collects the result. Both are deleted and hidden before the method returns.
            var workingRightLayer = visibleLayerRight + 1;

            var currentLayer = Layer.GetCurrent(CAMObject);

            // In "New" mode the prior selection is discarded rather than kept.
            if (mode != "New")
                Tool.TransferSelected(CAMObject, workingRightLayer);

            Selection.Clear(CAMObject);

            if (mode == "Remove")
                Layer.MakeOnlyVisible(CAMObject, visibleLayerRight + ", " + workingRightLayer);
            else
                Layer.MakeOnlyVisible(CAMObject, visibleLayerRight + ", " + sourceLayer);

            var rad = Utility.MeasurementUnit_ConvertValue(offset, "mm", CurrentModel.Units);

            Display.DrawFrame(CAMObject,
                X - (rad / 2),
                Y - (rad / 2),
                X + (rad / 2),
                Y + (rad / 2),
                CurrentModel.Units);

            //Put a dummy in visibleLayerRight (right visible)
            Layer.SetCurrent(CAMObject, visibleLayerRight);
            // The frame becomes a real polygon so it can act as the reference for the intersection
            // test.
            Tool.InsertPoligonOnFrame(CAMObject);

            Selection.SelectLayer(CAMObject, visibleLayerRight, "New");
            // Polygons are hidden and the single-layer restriction is lifted while the second
            // layer is added to the selection. Both settings are restored right after.
            Display.SetPolygonsVisibility(CAMObject, false);
            Layer.OnlyCurrentLayer(CAMObject, false);

            if (mode == "Remove")
                Selection.SelectLayer(CAMObject, workingRightLayer, "Add");
            else
                Selection.SelectLayer(CAMObject, sourceLayer, "Add");

            Display.SetPolygonsVisibility(CAMObject, true);
            Layer.OnlyCurrentLayer(CAMObject, true);

            if (mode == "Remove")
            {
                // -1 means nothing intersected the frame. The selection is cleared so no stray
                // items get deleted or moved.
                if (Selection.SelectByIntersection(CAMObject, workingRightLayer, visibleLayerRight, 0, CurrentModel.Units) == -1)
                    Selection.Clear(CAMObject);
                else
                    Selection.DeleteSelected(CAMObject);
            }
            else
            {
                if (Selection.SelectByIntersection(CAMObject, sourceLayer, visibleLayerRight, 0, CurrentModel.Units) == -1)
                    Selection.Clear(CAMObject);
                else
                    Tool.TransferSelected(CAMObject, workingRightLayer);
            }

            Layer.SetVisibility(CAMObject, workingRightLayer, true);
            Selection.SelectLayer(CAMObject, workingRightLayer, "New");
            // Whatever the working layer now holds is returned to sourceLayer. In every mode, the
            // result lives on sourceLayer.
            Tool.TransferSelected(CAMObject, sourceLayer);
            Layer.Delete(CAMObject, visibleLayerRight, true);
            Layer.Delete(CAMObject, workingRightLayer, true);
            Layer.SetVisibility(CAMObject, visibleLayerRight, false);
            Layer.SetVisibility(CAMObject, workingRightLayer, false);

            if (Display.IsFrameVisible(CAMObject))
                Display.SetFrameVisibility(CAMObject, false);
            Layer.SetCurrent(CAMObject, currentLayer);
            Layer.SetVisibility(CAMObject, currentLayer, true);
        }

        /// <summary>
        /// Turns the selected pads into a recognised component for smartComponent, then copies the
        /// result to every panel position. It returns false when nothing is selected or when
        /// recognition fails. In the failure case, a placeholder spot is drawn instead.
        /// </summary>
        public bool ConvertPad2Component(SmartComponent smartComponent, double xMark, double yMark,
            bool convertCascade, bool removePrevious)
        {
            if (Selection.HasSomethingSelected(CAMObject))
            {
                var workingLayer = Layer.GetCurrent(CAMObject);
                // Recognition always runs on the highlighted pad layer, whatever layer was
                // current.
                if (workingLayer != CurrentModel.LayerNumbers.HighlightedPad)
                {
                    workingLayer = CurrentModel.LayerNumbers.HighlightedPad;
                    Layer.SetCurrent(CAMObject, workingLayer);
                }

                var temporalLayer = GetNextAvailableLayerNumber();

                var currentLayerComponent = (smartComponent.PnpElement.ISide == 1)
                    ? GetTopComponentLayerNumber()
                    : GetBottomComponentLayerNumber();
                var currentVisibleLayer = (smartComponent.PnpElement.ISide == 1)
                    ? GetTopVisibleLayerNumber()
                    : GetBottomVisibleLayerNumber();
                var currentLayerEditCompo = (smartComponent.PnpElement.ISide == 1)
                    ? GetTopHighlightedLayerNumber()
                    : GetBottomHighlightedLayerNumber();

                // The flag is read before DeleteCAMComponentIfExists, which can reset it to false.
                // The else branch below needs the value from before that deletion.
                var isElementCAMComponent = smartComponent.IsCAMComponent;
                bool isComponentIdentified;
                if (removePrevious)
                    DeleteCAMComponentIfExists(smartComponent.ReferenceDesignator);

                // Only a component without pads has pads collected from the selection. The layers
                // at temporalLayer-1 and temporalLayer+1 are scratch space for that step, next to
                // the free layer found above.
                if (smartComponent.Pads.Count == 0)
                {
                    Tool.ReplicateSelected(CAMObject, temporalLayer + 1);
                    AddPads2SmartComponent(smartComponent, temporalLayer, workingLayer);
                    Layer.RestoreLayer(CAMObject, workingLayer);
                    Layer.Delete(CAMObject, temporalLayer - 1, false);
                    // Polygons and traces are hidden so that selecting the layer picks up only the
                    // copied pads.
                    Display.SetPolygonsVisibility(CAMObject, false);
                    Display.SetTracesVisibility(CAMObject, false);
                    Selection.SelectLayer(CAMObject, temporalLayer + 1, "New");
                    Layer.SetVisibility(CAMObject, temporalLayer + 1, true);
                    Tool.TransferSelected(CAMObject, temporalLayer - 1);
                    Display.SetPolygonsVisibility(CAMObject, true);
                    Display.SetTracesVisibility(CAMObject, true);
                    Layer.SetVisibility(CAMObject, temporalLayer - 1, true);
                    Layer.SetCurrent(CAMObject, temporalLayer - 1);
                }

                // A mark at (0, 0) counts as "no mark". Any other point snaps the marker to the
                // nearest element centre.
                if (xMark != 0 || yMark != 0)
                {
                    AddMarker2ClosestElementCenter(xMark, yMark, temporalLayer - 1);
                    Selection.SelectLayer(CAMObject, temporalLayer - 1, "New");
                }

                isComponentIdentified = ConvertOneFootprintToComponent(smartComponent.ReferenceDesignator);
                Tool.HideMarker(CAMObject);
                var currentLayer = Layer.GetCurrent(CAMObject);
                Selection.SelectLayer(CAMObject, currentLayer, "New");
                Layer.SetVisibility(CAMObject, currentLayer, true);

                if (isComponentIdentified)
                {
                    if (!smartComponent.IsCAMComponent)
                        smartComponent.IsCAMComponent = true;
                }
                else
                {
                    // On failure, the working layer is cleared only if the component was not a CAM
                    // component before this call.
                    if (!isElementCAMComponent)
                        Layer.Delete(CAMObject, workingLayer, true);
                    // The placeholder spot uses the undiscovered spot height, so unrecognised
                    // parts stay visible on the board.
                    AddCustomComponentSpot(smartComponent.FirstLocation.D_LocationX,
                        smartComponent.FirstLocation.D_LocationY,
                        smartComponent.ReferenceDesignator,
                        Layer.GetCurrent(CAMObject),
                        CurrentModel.UNDISCOVERED_SPOT_HEIGHT,
                        0);
                    Selection.SelectLayer(CAMObject, Layer.GetCurrent(CAMObject), "New");
                }

                ReplicateSmartComponent(smartComponent);
                Layer.Delete(CAMObject, temporalLayer, true);
                Layer.Delete(CAMObject, temporalLayer - 1, true);
                Layer.SetVisibility(CAMObject, temporalLayer - 1, false);
                Layer.SetVisibility(CAMObject, temporalLayer, false);
                Layer.SetVisibility(CAMObject, currentLayerComponent, false);
                Layer.SetVisibility(CAMObject, currentVisibleLayer, true);
                Selection.Clear(CAMObject);
                Layer.SetCurrent(CAMObject, workingLayer);

                // Every list entry with the same designator is updated with the outcome, so
                // duplicates stay in step.
                CurrentWorkingArea.ListComponents
                    .Where(x => x.ReferenceDesignator == smartComponent.ReferenceDesignator)
                    .ToList()
                    .ForEach(x =>
                    {
                        x.Identified = isComponentIdentified ? "Identified" : "Not Identified";
                        x.CAMRefDes = isComponentIdentified ? "None" : "";
                    });

                // Cascading to parts with the same part number happens only after a successful
                // recognition and only when it was asked for.
                if (isComponentIdentified & convertCascade)
                    ConvertSimilarPartNumber(smartComponent, xMark, yMark);
                return isComponentIdentified;
            }

            return false;
        }

        /// <summary>
        /// Copies the current selection to every panel position, then sends it to the component and
        /// visible layers of its side. Position (0, 0) is skipped because it is the original. For
        /// example, row 1, column 2 is copied by (2*OffsetX, 1*OffsetY).
        /// </summary>
        private void ReplicateSmartComponent(SmartComponent smartComponent)
        {
            if (CurrentModel.Panelized)
                for (var i = 0; i < CurrentModel.Rows; i++)
                {
                    for (var j = 0; j < CurrentModel.Cols; j++)
                    {
                        if (i != 0 || j != 0)
                            Tool.CopySelected(CAMObject, CurrentModel.OffsetX * j, CurrentModel.OffsetY * i,
                                CurrentModel.Units);
                    }
                }

            if (CurrentModel.Panelized)
                Selection.SelectLayer(CAMObject, Layer.GetCurrent(CAMObject), "New");

            // Only ISide 1 (top) or -1 (bottom) is replicated. Any other value leaves the
            // selection where it is.
            if (smartComponent.PnpElement.ISide == 1)
            {
                Tool.ReplicateSelected(CAMObject, GetTopComponentLayerNumber());
                Tool.TransferSelected(CAMObject, GetTopVisibleLayerNumber());
            }
            else if (smartComponent.PnpElement.ISide == -1)
            {
                Tool.ReplicateSelected(CAMObject, GetBottomComponentLayerNumber());
                Tool.TransferSelected(CAMObject, GetBottomVisibleLayerNumber());
            }

            // The highlighted pad layer is emptied because its content has now been moved to a
            // side layer.
            Layer.Delete(CAMObject, GetHighlightedPadLayerNumber(), true);
            Selection.Clear(CAMObject);
        }

        public void TransformPolygonsToPADs()
        {
            // The scratch layer sits above the highest loaded layer, so it cannot hold existing
            // data.
            var tempLayer = Layer.GetHighestLoadedLayer(CAMObject) + 1;

            Layer.SetCurrent(CAMObject, GetHighlightedPadLayerNumber());


            // All centres are read once before the loop, because each SelectClosest call below
            // replaces the selection.
            foreach (var center in Utility.ParseCenterElementLocation(Selection.GetElementSelectedCenter(CAMObject, CurrentModel.Units))
                )
            {
                Selection.SelectClosest(CAMObject, "New", Utility.ConvertString2Double(center.X),
                    Utility.ConvertString2Double(center.Y), false, false, CurrentModel.Units);
                var selectionProperties = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

                // Pads are kept as they are. Anything else becomes a single pad before being
                // collected.
                if (selectionProperties.Type != "Pad")
                    Tool.ConvertSelectedToOnePad(CAMObject);


                Tool.TransferSelected(CAMObject, tempLayer);
            }

            Layer.SetVisibility(CAMObject, tempLayer, true);
            Selection.SelectLayer(CAMObject, tempLayer, "New");
            // Collected pads return to the highlighted pad layer in one transfer.
            Tool.TransferSelected(CAMObject, GetHighlightedPadLayerNumber());
        }

        /// <summary>
        /// Rebuilds each selected non-pad element as a custom pad with its own D-code, placed at
        /// the element's centre. If the pad cannot be built, the frame polygon is moved to the
        /// highlighted pad layer instead.
        /// </summary>
        public void TransformPolygonsToPADsManually()
        {
            Layer.SetCurrent(CAMObject, GetHighlightedPadLayerNumber());

            foreach (var center in Utility.ParseCenterElementLocation(Selection.GetElementSelectedCenter(CAMObject, CurrentModel.Units))
                )
            {
                Selection.SelectClosest(CAMObject, "New", Utility.ConvertString2Double(center.X),
                    Utility.ConvertString2Double(center.Y), false, false, CurrentModel.Units);
                var prop = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

                if (prop.Type != "Pad")
                {
                    Selection.DeleteSelected(CAMObject);

                    var tempLayer = GetNextAvailableLayerNumber();
                    Layer.SetVisibility(CAMObject, tempLayer, true);
                    Layer.SetCurrent(CAMObject, tempLayer);

                    Display.DrawFrame(CAMObject,
                        Utility.ConvertString2Double(prop.X1),
                        Utility.ConvertString2Double(prop.Y1),
                        Utility.ConvertString2Double(prop.X2),
                        Utility.ConvertString2Double(prop.Y2),
                        CurrentModel.Units);

                    Tool.InsertPoligonOnFrame(CAMObject);
                    Selection.SelectLayer(CAMObject, tempLayer, "New");

                    if (Tool.BuildCustomPadFromFrame(CAMObject, ANY_NEW_PAD_DCODE))
                    {
                        //Remove this polygon
                        Selection.DeleteSelected(CAMObject);
                        Layer.SetCurrent(CAMObject, GetHighlightedPadLayerNumber());
                        Tool.InsertPad(CAMObject, ANY_NEW_PAD_DCODE,
                            Utility.ConvertString2Double(prop.CenterX),
                            Utility.ConvertString2Double(prop.CenterY),
                            0,
                            0,
                            CurrentModel.Units);
                        // The D-code advances only after a successful build, so every custom pad
                        // gets a distinct code.
                        ANY_NEW_PAD_DCODE++;
                    }
                    else
                        Tool.TransferSelected(CAMObject, GetHighlightedPadLayerNumber());

                    Layer.SetVisibility(CAMObject, tempLayer, false);
                }
            }

            Selection.SelectLayer(CAMObject, GetHighlightedPadLayerNumber(), "New");
        }

        public void AddMarker2ClosestElementCenter(double xMark, double yMark, int workingLayer)
        {
            Layer.SetVisibility(CAMObject, workingLayer, true);
            Layer.SetCurrent(CAMObject, workingLayer);

            // A mark at (0, 0) means no marker. The layer is still made visible and current.
            if (xMark != 0 || yMark != 0)
            {
                Tool.HideMarker(CAMObject);
                Selection.SelectClosest(CAMObject, "New", xMark, yMark, false, false, CurrentModel.Units);
                var selectionProperties = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
                Tool.DragCrosshair(CAMObject, true);
                Tool.ShowMarker(CAMObject, selectionProperties.CenterX, selectionProperties.CenterY, CurrentModel.Units);
            }
        }

        /// <summary>
        /// Clears the highlight layers on both sides. Each layer is shown only for the time of the
        /// delete and then returned to its earlier visibility.
        /// </summary>
        public void DeleteHighlightedElements()
        {
            PCBHightlightedRefDes.Clear();
            var isVisibleTop = Layer.IsVisible(CAMObject, CurrentModel.LayerNumbers.TopHighlight);
            var isVisibleBottom = Layer.IsVisible(CAMObject, CurrentModel.LayerNumbers.BottomHighlight);

            if (!isVisibleTop)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopHighlight, true);
            if (!isVisibleBottom)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, true);

            Selection.SelectLayers(CAMObject, CurrentModel.LayerNumbers.TopHighlight + ", " +
                                           CurrentModel.LayerNumbers.BottomHighlight);
            Selection.DeleteSelected(CAMObject);

            if (!isVisibleTop)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopHighlight, false);
            if (!isVisibleBottom)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, false);
        }

        /// <summary>
        /// Rebuilds the highlight layers from the visible layers. When a solder mask layer exists
        /// on a side, the pads of that side's visible components are added from it. Afterwards, the
        /// highlighted set equals the visible set.
        /// </summary>
        public void
            ReplicateAllVisibleElementsAsHightlihgted()
        {
            DeleteHighlightedElements();

            //TOP

            var isVisibleTop = Layer.IsVisible(CAMObject, GetTopVisibleLayerNumber());
            if (!isVisibleTop)
                Layer.SetVisibility(CAMObject, GetTopVisibleLayerNumber(), true);
            Selection.SelectLayer(CAMObject, GetTopVisibleLayerNumber(), "New");
            Tool.ReplicateSelected(CAMObject, GetTopHighlightedLayerNumber());
            Selection.Clear(CAMObject);
            // A layer number of 0 or less means no solder mask is defined for this side.
            if (CurrentModel.LayerNumbers.TopSolderMask > 0)
            {
                var soldermaskLayerNumber = CurrentModel.LayerNumbers.TopSolderMask;
                Layer.SetVisibility(CAMObject, soldermaskLayerNumber, true);
                Layer.SetCurrent(CAMObject, soldermaskLayerNumber);
                SelectPadComponentsFromCurrentLayer(
                    CurrentModel.SmartComponents.Values.Where(x =>
                        (x.PnpElement.ISide == 1) & PCBVisibleRefDes.Contains(x.ReferenceDesignator)).ToList(), false);
                Tool.ReplicateSelected(CAMObject, CurrentModel.LayerNumbers.TopHighlight);
                Layer.SetVisibility(CAMObject, soldermaskLayerNumber, false);
                Selection.Clear(CAMObject);
            }

            if (!isVisibleTop)
                Layer.SetVisibility(CAMObject, GetTopVisibleLayerNumber(), false);


            //BOTTOM

            var areVisibleBottom = Layer.IsVisible(CAMObject, GetBottomVisibleLayerNumber());
            if (!areVisibleBottom)
                Layer.SetVisibility(CAMObject, GetBottomVisibleLayerNumber(), true);
            Selection.SelectLayer(CAMObject, GetBottomVisibleLayerNumber(), "New");
            Tool.ReplicateSelected(CAMObject, GetBottomHighlightedLayerNumber());
            Selection.Clear(CAMObject);
            if (CurrentModel.LayerNumbers.BottomSolderMask > 0)
            {
                var soldermaskLayerNumber = CurrentModel.LayerNumbers.BottomSolderMask;
                Layer.SetVisibility(CAMObject, soldermaskLayerNumber, true);
                Layer.SetCurrent(CAMObject, soldermaskLayerNumber);
                SelectPadComponentsFromCurrentLayer(
                    CurrentModel.SmartComponents.Values.Where(x =>
                        (x.PnpElement.ISide == -1) & PCBVisibleRefDes.Contains(x.ReferenceDesignator)).ToList(), false);
                Tool.ReplicateSelected(CAMObject, CurrentModel.LayerNumbers.BottomHighlight);
                Layer.SetVisibility(CAMObject, soldermaskLayerNumber, false);
                Selection.Clear(CAMObject);
            }

            if (!areVisibleBottom)
                Layer.SetVisibility(CAMObject, GetBottomVisibleLayerNumber(), false);

            Selection.Clear(CAMObject);
            PCBHightlightedRefDes.Clear();
            PCBHightlightedRefDes.UnionWith(PCBVisibleRefDes);
        }

        /// <summary>
        /// Deletes everything on both component layers and keeps each layer's earlier visibility.
        /// </summary>
        public void DeleteAllPCBComponents()
        {
            var isVisibleTop = Layer.IsVisible(CAMObject, CurrentModel.LayerNumbers.TopComponent);
            var isVisibleBottom = Layer.IsVisible(CAMObject, CurrentModel.LayerNumbers.BottomComponent);

            if (!isVisibleTop)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopComponent, true);
            if (!isVisibleBottom)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomComponent, true);

            Selection.SelectLayers(CAMObject, CurrentModel.LayerNumbers.TopComponent + ", " +
                                           CurrentModel.LayerNumbers.BottomComponent);
            Selection.DeleteSelected(CAMObject);

            if (!isVisibleTop)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopComponent, false);
            if (!isVisibleBottom)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomComponent, false);
        }

        public void DeleteAllPCBVisibleElements()
        {
            var isVisibleTop = Layer.IsVisible(CAMObject, CurrentModel.LayerNumbers.TopVisible);
            var isVisibleBottom = Layer.IsVisible(CAMObject, CurrentModel.LayerNumbers.BottomVisible);

            if (!isVisibleTop)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopVisible, true);
            if (!isVisibleBottom)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomVisible, true);

            Selection.SelectLayers(CAMObject, CurrentModel.LayerNumbers.TopVisible + ", " +
                                           CurrentModel.LayerNumbers.BottomVisible);
            Selection.DeleteSelected(CAMObject);

            if (!isVisibleTop)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopVisible, false);
            if (!isVisibleBottom)
                Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomVisible, false);
        }

        /// <summary>
        /// Rebuilds the visible layers as copies of the component layers and marks every known
        /// designator as visible.
        /// </summary>
        public void
            ReplicateAllComponentAsVisible()
        {
            DeleteAllPCBVisibleElements();

            //TOP
            Layer.SetVisibility(CAMObject, GetTopComponentLayerNumber(), true);
            Selection.SelectLayer(CAMObject, GetTopComponentLayerNumber(), "New");
            Tool.ReplicateSelected(CAMObject, GetTopVisibleLayerNumber());
            Layer.SetVisibility(CAMObject, GetTopComponentLayerNumber(), false);

            //BOTTOM
            Layer.SetVisibility(CAMObject, GetBottomComponentLayerNumber(), true);
            Selection.SelectLayer(CAMObject, GetBottomComponentLayerNumber(), "New");
            Tool.ReplicateSelected(CAMObject, GetBottomVisibleLayerNumber());
            Layer.SetVisibility(CAMObject, GetBottomComponentLayerNumber(), false);

            Selection.Clear(CAMObject);
            PCBVisibleRefDes.Clear();
            PCBVisibleRefDes.UnionWith(CurrentModel.SmartComponents.Keys);
        }

        /// <summary>
        /// Rebuilds the visible layers with only the components the working area shows: their
        /// spots and CAM components are copied from the component layer of their side, as
        /// ReplicateAllComponentAsVisible copies all of them.
        /// </summary>
        public void RepaintOnlyVisibleComponents(WorkingAreaState workingArea)
        {
            var visible = new HashSet<string>(workingArea.VisibleComponents.SelectMany(item => Utility.GetIndividualRefDes(item.ReferenceDesignator)));
            DeleteAllPCBVisibleElements();

            foreach (int side in new[] { 1, -1 })
            {
                var components = CurrentModel.SmartComponents.Values.Where(sc => sc.PnpElement.ISide == side && visible.Contains(sc.ReferenceDesignator)).ToList();
                if (components.Count == 0)
                    continue;

                int componentLayer = side == 1 ? GetTopComponentLayerNumber() : GetBottomComponentLayerNumber();
                int visibleLayer = side == 1 ? GetTopVisibleLayerNumber() : GetBottomVisibleLayerNumber();
                bool isVisible = Layer.IsVisible(CAMObject, componentLayer);
                Layer.SetVisibility(CAMObject, componentLayer, true);
                Layer.SetCurrent(CAMObject, componentLayer);

                var spots = components.Where(sc => !sc.IsCAMComponent).ToList();
                if (spots.Count != 0)
                {
                    SelectSpotsFromCurrentLayer(spots);
                    Tool.ReplicateSelected(CAMObject, visibleLayer);
                    Selection.Clear(CAMObject);
                }

                var camComponents = components.Where(sc => sc.IsCAMComponent).ToList();
                if (camComponents.Count != 0)
                {
                    SelectComponentsFromCurrentLayer(camComponents);
                    Tool.ReplicateSelected(CAMObject, visibleLayer);
                    Selection.Clear(CAMObject);
                }

                Layer.SetVisibility(CAMObject, componentLayer, isVisible);
            }

            PCBVisibleRefDes.Clear();
            PCBVisibleRefDes.UnionWith(visible.Where(CurrentModel.SmartComponents.ContainsKey));
        }

        /// <summary>
        /// An element with zero width or length has no box, so the closest item to its centre is
        /// selected. Otherwise, the selection box spans the element. For example, a centre X of 10
        /// with width 4 gives a box from 8 to 12.
        /// </summary>
        public void SelectPCBElement(PCBElement element, string mode)
        {
            if (element.d_width == 0 || element.d_lenght == 0)
                Selection.SelectClosest(CAMObject, mode, element.d_centerX, element.d_centerY, false, false, CurrentModel.Units);
            else
            {
                var MinUserX = element.d_centerX - element.d_width / 2;
                var MaxUserX = element.d_centerX + element.d_width / 2;
                var MinUserY = element.d_centerY - element.d_lenght / 2;
                var MaxUserY = element.d_centerY + element.d_lenght / 2;
                Selection.SelectEX(CAMObject, mode, MinUserX, MinUserY, MaxUserX, MaxUserY, CurrentModel.Units);
            }
        }

    }


}
