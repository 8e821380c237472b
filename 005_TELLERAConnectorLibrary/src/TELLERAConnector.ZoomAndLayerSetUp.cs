/*
 * Removes highlight elements from the board, zooms the CAM view, and reserves and configures the
 * working layers that the other highlight code draws on, all through CAMObject and the layer
 * numbers cached in CurrentModel.LayerNumbers. The Get...LayerNumber methods form a chain: top
 * component, bottom component, top visible, bottom visible, top highlight, bottom highlight. Each
 * one returns its cached number, or else finds a layer by name or type, or else asks the previous
 * link for its number and tries the slot above it. Every result above zero is written back to the
 * cache, so later calls return it without searching again. SetUpLayers fills that cache from the
 * layer list and then names, types, colors, shows and empties the working layers.
 * RestartLayerInformation zeroes every cached number, so the next getter or SetUpLayers call
 * searches again.
 */
using CAMIntegration;
using TELLERAFileSystem;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TELLERAConnectorLibrary
{
    public partial class TELLERAConnector
    {
        /// <summary>
        /// Remove highlighting of the remove set on the PCB.
        /// </summary>
        /// <param name="removeSet">Set containing references designators to be removed from the PCB.</param>
        public void RemoveHighlightElementsOnPCB(HashSet<string> removeSet)
        {
            // Any exception is caught and discarded, so callers get no sign that the removal
            // stopped partway.
            try
            {
                List<SmartComponent> tempScs = new List<SmartComponent>(removeSet.Count);
                // Reference designators with no entry in CurrentModel.SmartComponents are skipped.
                // An empty or fully unknown set still runs the layer switching below and deletes
                // nothing, because the selection was cleared first.
                foreach (string refDes in removeSet)
                {
                    if (CurrentModel.SmartComponents.ContainsKey(refDes))
                    {
                        tempScs.Add(CurrentModel.SmartComponents[refDes]);
                    }
                }

                // Components are split into four buckets by side and by IsCAMComponent. ISide 1
                // goes to the top highlight layer and -1 to the bottom one. Any other ISide value
                // is dropped and never selected.
                int scCount = tempScs.Count;
                List<SmartComponent> camComponents = new List<SmartComponent>(scCount);
                List<SmartComponent> spotComponents = new List<SmartComponent>(scCount);
                List<SmartComponent> camBottomComponents = new List<SmartComponent>(scCount);
                List<SmartComponent> spotBottomComponents = new List<SmartComponent>(scCount);
                for (int j = 0; j < scCount; j++)
                {
                    SmartComponent sc = tempScs[j];
                    if (sc.PnpElement.ISide == 1)
                    {
                        if (!sc.IsCAMComponent)
                        {
                            spotComponents.Add(sc);
                        }
                        else
                        {
                            camComponents.Add(sc);
                        }
                    }
                    else if (sc.PnpElement.ISide == -1)
                    {
                        if (!sc.IsCAMComponent)
                        {
                            spotBottomComponents.Add(sc);
                        }
                        else
                        {
                            camBottomComponents.Add(sc);
                        }
                    }
                }

                // The selection is cleared first so that the single DeleteSelected at the end
                // removes only what the two passes below select.
                Selection.Clear(CAMObject);
                // On an empty cache this call can resolve the whole layer chain, because each
                // getter asks the one before it.
                int topNumber = GetTopHighlightedLayerNumber();
                // The layer's original visibility is remembered, the layer is shown while its
                // elements are selected, and it is hidden again afterwards if it started hidden.
                bool topVisible = Layer.IsVisible(CAMObject, topNumber);
                if (!topVisible)
                {
                    Layer.SetVisibility(CAMObject, topNumber, true);
                }
                // The FromCurrentLayer selection helpers below run after this layer is made
                // current, so each pass works on one side's highlight layer.
                Layer.SetCurrent(CAMObject, topNumber);
                // For CAM components both the pad and component elements are selected. Non-CAM
                // components only have spots selected.
                if (camComponents.Count != 0)
                {
                    SelectPadComponentsFromCurrentLayer(camComponents, false);
                    SelectComponentsFromCurrentLayer(camComponents, false);
                }
                if (spotComponents.Count != 0)
                {
                    SelectSpotsFromCurrentLayer(spotComponents, false);
                }
                if (!topVisible)
                {
                    Layer.SetVisibility(CAMObject, topNumber, false);
                }

                // The same pass repeats on the bottom highlight layer. The top selection is not
                // cleared in between, so it adds to what is already selected.
                int bottomNumber = GetBottomHighlightedLayerNumber();
                bool bottomVisible = Layer.IsVisible(CAMObject, bottomNumber);
                if (!bottomVisible)
                {
                    Layer.SetVisibility(CAMObject, bottomNumber, true);
                }
                Layer.SetCurrent(CAMObject, bottomNumber);
                if (camBottomComponents.Count != 0)
                {
                    SelectPadComponentsFromCurrentLayer(camBottomComponents, false);
                    SelectComponentsFromCurrentLayer(camBottomComponents, false);
                }
                if (spotBottomComponents.Count != 0)
                {
                    SelectSpotsFromCurrentLayer(spotBottomComponents, false);
                }
                if (!bottomVisible)
                {
                    Layer.SetVisibility(CAMObject, bottomNumber, false);
                }

                // One delete removes the elements selected on both highlight layers together.
                Selection.DeleteSelected(CAMObject);
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Sets the highlight to the components on PCB.
        /// </summary>
        /// <param name="smartComponents">List of smart components to be highlighted.</param>
        public void SetMultipleHighlightedComponent(List<SmartComponent> smartComponents)
        {
            HashSet<string> addSet = new HashSet<string>();
            try
            {
                // Existing highlight elements are removed before new ones are added, so only the
                // passed components stay highlighted.
                DeleteHighlightedElements();

                // The same reference designators feed both the drawing call and the tracked set.
                // Duplicates in the input collapse in both HashSets.
                List<string> refDesSCs = smartComponents.Select(sc => sc.ReferenceDesignator).ToList();

                addSet.UnionWith(refDesSCs);
                AddHighlightElementsOnPCB(addSet, null);
                // The tracked set is replaced only after AddHighlightElementsOnPCB returns. If
                // anything above throws, the catch leaves PCBHightlightedRefDes unchanged.
                PCBHightlightedRefDes.Clear();
                PCBHightlightedRefDes.UnionWith(refDesSCs);
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Clears the tracked highlight state and then the drawn highlight elements, leaving
        /// nothing highlighted.
        /// </summary>
        public void NoHighlightedComponent()
        {
            ClearHighlightedComponents();
            DeleteHighlightedElements();
        }

        /// <summary>
        /// Adjust the zoom level to the whole pcb.
        /// </summary>
        public void AdjustZoomToPCB(bool zoomOnMasterPCB = false)
        {
            // With zoomOnMasterPCB the view is fitted to the SinglePcbArea rectangle in model
            // units. The corners are (X, Y) and (X+Width, Y+Height); for example X=10, Y=5,
            // Width=100, Height=80 gives the region 10,5 to 110,85. Otherwise the whole drawing is
            // fitted.
            if (zoomOnMasterPCB)
            {
                Display.ZoomOnRegion(CAMObject, (double)CurrentModel.SinglePcbArea.X, (double)CurrentModel.SinglePcbArea.Y,
                    (double)(CurrentModel.SinglePcbArea.X + CurrentModel.SinglePcbArea.Width),
                    (double)(CurrentModel.SinglePcbArea.Y + CurrentModel.SinglePcbArea.Height), CurrentModel.Units);
            }
            else
            {
                Display.ZoomAll(CAMObject, false);
            }
        }

        /// <summary>
        /// Adjust the zoom level to the selected components.
        /// </summary>
        public void AdjustZoomToSelectedComponents(bool zoomOnMasterPCB = false)
        {
            // Zooms to the highlighted elements with useDefaultRegion false, and adds no
            // contextual step afterwards.
            ZoomOnHighlighted(false, zoomOnMasterPCB);
        }

        /// <summary>
        /// Adjust the zoom level to a single selected component.
        /// </summary>
        public void AdjustZoomToSingleSelectedComponent(bool useDefaultRegion = false, bool zoomOnMasterPCB = false)
        {
            // On the master PCB the zoom to the component is followed by AdjustToContextualZoom,
            // which halves the zoom value.
            ZoomOnHighlighted(useDefaultRegion, zoomOnMasterPCB);
            if (zoomOnMasterPCB)
            {
                AdjustToContextualZoom();
            }
        }

        /// <summary>
        /// Adjust zoom to a contextual zoom level.
        /// </summary>
        public void AdjustToContextualZoom()
        {
            // The current zoom value is multiplied by this factor; for example a zoom of 4 becomes
            // 2.
            const double contextScale = 0.5;
            // The zoom arrives as a string and is parsed with double.Parse under the current
            // culture, then written back as a string.
            double currentZoom = double.Parse(Display.GetZoom(CAMObject));
            // The view center is read before the zoom changes and applied again afterwards, so the
            // view keeps the same center point. The coordinate strings are joined with ", " to
            // form one argument.
            string[] centerStrs = Display.GetViewCenter(CAMObject, CurrentModel.Units);
            Display.SetZoom(CAMObject, (currentZoom * contextScale).ToString());
            Display.SetViewCenter(CAMObject, string.Join(", ", centerStrs), CurrentModel.Units);
        }

        /// <summary>
        /// Walks every layer from 1 to the highest loaded layer. Each layer typed NFL, CMU or CML
        /// is passed to Layer.Delete, hidden and retyped to SIG. The numbers cached in
        /// CurrentModel.LayerNumbers are left as they are; RestartLayerInformation is what clears
        /// them.
        /// </summary>
        public void ClearNotFunctionalLayers()
        {
            int lastLayerNumber = Layer.GetHighestLoadedLayer(CAMObject);
            for (int layer = 1; layer <= lastLayerNumber; layer++)
            {
                // The type name is read up to three times per layer, once for each compared code.
                if (Layer.GetTypeName(CAMObject, layer) == "NFL" || Layer.GetTypeName(CAMObject, layer) == "CMU" ||
                    Layer.GetTypeName(CAMObject, layer) == "CML")
                {
                    Layer.Delete(CAMObject, layer, true);
                    Layer.SetVisibility(CAMObject, layer, false);
                    Layer.SetTypeName(CAMObject, layer, "SIG");
                }
            }
        }

        /// <summary>
        /// Restart the Layer information as the Layer Dictionary.
        /// </summary>
        public void RestartLayerInformation()
        {
            // Zero marks a role as unassigned. The getters search again only when their cached
            // value is exactly 0, and the first-match checks in SetUpLayers test for values of 0
            // or below.
            CurrentModel.LayerNumbers.BorderOutline = 0;
            CurrentModel.LayerNumbers.TopSolderMask = 0;
            CurrentModel.LayerNumbers.BottomSolderMask = 0;
            CurrentModel.LayerNumbers.TopCopperPaste = 0;
            CurrentModel.LayerNumbers.BottomCopperPaste = 0;
            CurrentModel.LayerNumbers.TopSolderPaste = 0;
            CurrentModel.LayerNumbers.BottomSolderPaste = 0;
            CurrentModel.LayerNumbers.TopSilkScreen = 0;
            CurrentModel.LayerNumbers.BottomSilkScreen = 0;
            CurrentModel.LayerNumbers.TopStencil = 0;
            CurrentModel.LayerNumbers.BottomStencil = 0;
            CurrentModel.LayerNumbers.TopComponent = 0;
            CurrentModel.LayerNumbers.BottomComponent = 0;
            CurrentModel.LayerNumbers.TopVisible = 0;
            CurrentModel.LayerNumbers.BottomVisible = 0;
            CurrentModel.LayerNumbers.TopHighlight = 0;
            CurrentModel.LayerNumbers.BottomHighlight = 0;
            CurrentModel.LayerNumbers.ViewDescriptionBg = 0;
            CurrentModel.LayerNumbers.ViewDescriptionText = 0;
            CurrentModel.LayerNumbers.HighlightedPad = 0;
        }

        /// <summary>
        /// Setup all the necessary layers to be used by the CAMManager.
        /// </summary>
        public void SetUpLayers(bool clearLayers)
        {
            // The visible-layer string is saved here and restored with MakeOnlyVisible after every
            // layer has been made visible for the scan.
            string visibleLayersString = GetVisibleLayers();
            // The running mode is captured before switching to background mode and restored as the
            // last step.
            string runType = Display.GetRunningMode(CAMObject);
            Display.RunBackground(CAMObject);

            Layer.VisibilityAllLayers(CAMObject, Layer.Visibility.Visible);
            // Every layer is made visible first so the list covers all loaded layers. The
            // dictionary is keyed by layer number, and ToDictionary throws if a number appears
            // twice. The snapshot keeps the Name, Type, Color and Visible values from this moment.
            Dictionary<int, LayerModel> layerInfo = Layer.GetVisibleLayerList(CAMObject, Layer.GetHighestLoadedLayer(CAMObject) + 9).ToDictionary(x => x.Number);
            foreach (LayerModel layer in layerInfo.Values)
            {
                // Each layer is matched by type code or file extension, and continue gives it at
                // most one role. Border outline, solder paste and component roles take the last
                // matching layer. Solder mask, copper and silk screen roles are guarded by the <=
                // 0 checks, so they keep the first match or any value that was already cached.
                if (layer.Type == "BOL" || layer.Extension == "GM1")
                {
                    CurrentModel.LayerNumbers.BorderOutline = layer.Number;
                    continue;
                }
                if (CurrentModel.LayerNumbers.TopSolderMask <= 0)
                {
                    if (layer.Type == "MSU" || layer.Extension == "GTS")
                    {
                        CurrentModel.LayerNumbers.TopSolderMask = layer.Number;
                        continue;
                    }
                }
                if (CurrentModel.LayerNumbers.BottomSolderMask <= 0)
                {
                    if (layer.Type == "MSL" || layer.Extension == "GBS")
                    {
                        CurrentModel.LayerNumbers.BottomSolderMask = layer.Number;
                        continue;
                    }
                }
                if (CurrentModel.LayerNumbers.TopCopperPaste <= 0)
                {
                    if (layer.Type == "CPU" || layer.Extension == "GTL")
                    {
                        CurrentModel.LayerNumbers.TopCopperPaste = layer.Number;
                        continue;
                    }
                }
                if (CurrentModel.LayerNumbers.BottomCopperPaste <= 0)
                {
                    if (layer.Type == "CPL" || layer.Extension == "GBL")
                    {
                        CurrentModel.LayerNumbers.BottomCopperPaste = layer.Number;
                        continue;
                    }
                }
                if (layer.Type == "SPU" || layer.Extension == "GTP")
                {
                    CurrentModel.LayerNumbers.TopSolderPaste = layer.Number;
                    continue;
                }
                if (layer.Type == "SPL" || layer.Extension == "GBP")
                {
                    CurrentModel.LayerNumbers.BottomSolderPaste = layer.Number;
                    continue;
                }
                if (CurrentModel.LayerNumbers.TopSilkScreen <= 0)
                {
                    if (layer.Type == "SKU" || layer.Extension == "GTO")
                    {
                        CurrentModel.LayerNumbers.TopSilkScreen = layer.Number;
                        continue;
                    }
                }
                if (CurrentModel.LayerNumbers.BottomSilkScreen <= 0)
                {
                    if (layer.Type == "SKL" || layer.Extension == "GBO")
                    {
                        CurrentModel.LayerNumbers.BottomSilkScreen = layer.Number;
                        continue;
                    }
                }
                // Component layers are recognized only by type code here. A number found now
                // stays, because the getter calls below return a nonzero cached value unchanged.
                if (layer.Type == "CMU")
                {
                    CurrentModel.LayerNumbers.TopComponent = layer.Number;
                    continue;
                }
                if (layer.Type == "CML")
                {
                    CurrentModel.LayerNumbers.BottomComponent = layer.Number;
                    continue;
                }
            }

            // The assignment order matters. On an empty cache, GetBottomHighlightedLayerNumber
            // recursively resolves the top highlight, both visible layers and both component
            // layers. For example, with highest loaded layer 12, no named layers and empty slots,
            // the chain becomes 13 (top component), 14, 15, 16, 17 and 18 (bottom highlight). The
            // later calls then just return those cached numbers.
            CurrentModel.LayerNumbers.HighlightedPad = GetHighlightedPadLayerNumber();
            CurrentModel.LayerNumbers.ViewDescriptionText = GetViewDescriptionTextLayerNumber();
            CurrentModel.LayerNumbers.ViewDescriptionBg = GetViewDescriptionBgLayerNumber();
            CurrentModel.LayerNumbers.BottomHighlight = GetBottomHighlightedLayerNumber();
            CurrentModel.LayerNumbers.TopHighlight = GetTopHighlightedLayerNumber();
            CurrentModel.LayerNumbers.BottomVisible = GetBottomVisibleLayerNumber();
            CurrentModel.LayerNumbers.TopVisible = GetTopVisibleLayerNumber();
            CurrentModel.LayerNumbers.BottomComponent = GetBottomComponentLayerNumber();
            CurrentModel.LayerNumbers.TopComponent = GetTopComponentLayerNumber();

            // The user's original visibility is restored before the working layers are configured.
            // The SetVisibility calls below then override it only for those layers.
            Layer.MakeOnlyVisible(CAMObject, visibleLayersString);

            #region Component Related Layers
            // A layer in the snapshot has only the properties that differ changed. When
            // CurrentModel.OdbPP is true, its name and visibility are left alone. A number missing
            // from the snapshot is a slot that was not listed, so name, type, color and visibility
            // are all set. Component layers end hidden, apart from the OdbPP case for an existing
            // layer.
            if (CurrentModel.LayerNumbers.TopComponent > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.TopComponent))
                {
                    if (!CurrentModel.OdbPP && layerInfo[CurrentModel.LayerNumbers.TopComponent].Name != "TopComponents")
                        Layer.SetName(CAMObject, CurrentModel.LayerNumbers.TopComponent, "TopComponents");

                    if (layerInfo[CurrentModel.LayerNumbers.TopComponent].Type != "CMU")
                        Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.TopComponent, "CMU");

                    if (layerInfo[CurrentModel.LayerNumbers.TopComponent].Color != (int)Layer.Color.LightGreen)
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.TopComponent, (int)Layer.Color.LightGreen);

                    if (!CurrentModel.OdbPP && layerInfo[CurrentModel.LayerNumbers.TopComponent].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopComponent, false);
                }
                else
                {
                    Layer.SetName(CAMObject, CurrentModel.LayerNumbers.TopComponent, "TopComponents");
                    Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.TopComponent, "CMU");
                    Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.TopComponent, (int)Layer.Color.LightGreen);
                    Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopComponent, false);
                }
            }

            // The bottom component layer follows the same rules as the top one, with the name
            // BottomComponents and type CML.
            if (CurrentModel.LayerNumbers.BottomComponent > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.BottomComponent))
                {
                    if (!CurrentModel.OdbPP && layerInfo[CurrentModel.LayerNumbers.BottomComponent].Name != "BottomComponents")
                        Layer.SetName(CAMObject, CurrentModel.LayerNumbers.BottomComponent, "BottomComponents");

                    if (layerInfo[CurrentModel.LayerNumbers.BottomComponent].Type != "CML")
                        Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.BottomComponent, "CML");

                    if (layerInfo[CurrentModel.LayerNumbers.BottomComponent].Color != (int)Layer.Color.LightGreen)
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.BottomComponent, (int)Layer.Color.LightGreen);

                    if (!CurrentModel.OdbPP && layerInfo[CurrentModel.LayerNumbers.BottomComponent].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomComponent, false);

                }
                else
                {
                    Layer.SetName(CAMObject, CurrentModel.LayerNumbers.BottomComponent, "BottomComponents");
                    Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.BottomComponent, "CML");
                    Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.BottomComponent, (int)Layer.Color.LightGreen);
                    Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomComponent, false);
                }

            }

            // The visible-component layers become NFL layers, shown in light green. The top and
            // bottom layers differ only in name.
            if (CurrentModel.LayerNumbers.TopVisible > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.TopVisible))
                {
                    if (layerInfo[CurrentModel.LayerNumbers.TopVisible].Name != "TopVisibleComponents")
                        Layer.SetName(CAMObject, CurrentModel.LayerNumbers.TopVisible, "TopVisibleComponents");

                    if (layerInfo[CurrentModel.LayerNumbers.TopVisible].Type != "NFL")
                        Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.TopVisible, "NFL");

                    if (layerInfo[CurrentModel.LayerNumbers.TopVisible].Color != (int)Layer.Color.LightGreen)
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.TopVisible, (int)Layer.Color.LightGreen);

                    if (!layerInfo[CurrentModel.LayerNumbers.TopVisible].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopVisible, true);

                }
                else
                {
                    Layer.SetName(CAMObject, CurrentModel.LayerNumbers.TopVisible, "TopVisibleComponents");
                    Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.TopVisible, "NFL");
                    Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.TopVisible, (int)Layer.Color.LightGreen);
                    Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopVisible, true);
                }
            }

            if (CurrentModel.LayerNumbers.BottomVisible > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.BottomVisible))
                {
                    if (layerInfo[CurrentModel.LayerNumbers.BottomVisible].Name != "BottomVisibleComponents")
                        Layer.SetName(CAMObject, CurrentModel.LayerNumbers.BottomVisible, "BottomVisibleComponents");

                    if (layerInfo[CurrentModel.LayerNumbers.BottomVisible].Type != "NFL")
                        Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.BottomVisible, "NFL");

                    if (layerInfo[CurrentModel.LayerNumbers.BottomVisible].Color != (int)Layer.Color.LightGreen)
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.BottomVisible, (int)Layer.Color.LightGreen);

                    if (!layerInfo[CurrentModel.LayerNumbers.BottomVisible].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomVisible, true);
                }
                else
                {
                    Layer.SetName(CAMObject, CurrentModel.LayerNumbers.BottomVisible, "BottomVisibleComponents");
                    Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.BottomVisible, "NFL");
                    Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.BottomVisible, (int)Layer.Color.LightGreen);
                    Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomVisible, true);
                }
            }

            // The highlight layers are NFL layers drawn in yellow and kept visible.
            // RemoveHighlightElementsOnPCB later selects and deletes elements on them.
            if (CurrentModel.LayerNumbers.TopHighlight > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.TopHighlight))
                {
                    if (layerInfo[CurrentModel.LayerNumbers.TopHighlight].Name != "TopSelectedComponents")
                        Layer.SetName(CAMObject, CurrentModel.LayerNumbers.TopHighlight, "TopSelectedComponents");

                    if (layerInfo[CurrentModel.LayerNumbers.TopHighlight].Type != "NFL")
                        Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.TopHighlight, "NFL");

                    if (layerInfo[CurrentModel.LayerNumbers.TopHighlight].Color != (int)Layer.Color.Yellow)
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.TopHighlight, (int)Layer.Color.Yellow);

                    if (!layerInfo[CurrentModel.LayerNumbers.TopHighlight].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopHighlight, true);
                }
                else
                {
                    Layer.SetName(CAMObject, CurrentModel.LayerNumbers.TopHighlight, "TopSelectedComponents");
                    Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.TopHighlight, "NFL");
                    Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.TopHighlight, (int)Layer.Color.Yellow);
                    Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.TopHighlight, true);
                }
            }

            if (CurrentModel.LayerNumbers.BottomHighlight > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.BottomHighlight))
                {
                    if (layerInfo[CurrentModel.LayerNumbers.BottomHighlight].Name != "BottomSelectedComponents")
                        Layer.SetName(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, "BottomSelectedComponents");

                    if (layerInfo[CurrentModel.LayerNumbers.BottomHighlight].Type != "NFL")
                        Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, "NFL");

                    if (layerInfo[CurrentModel.LayerNumbers.BottomHighlight].Color != (int)Layer.Color.Yellow)
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, (int)Layer.Color.Yellow);

                    if (!layerInfo[CurrentModel.LayerNumbers.BottomHighlight].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, true);
                }
                else
                {
                    Layer.SetName(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, "BottomSelectedComponents");
                    Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, "NFL");
                    Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, (int)Layer.Color.Yellow);
                    Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.BottomHighlight, true);
                }
            }
            #endregion Component Related Layers

            #region ViewDescription Layers
            // The view description background is DarkRed and its text is Yellow. Both are NFL
            // layers and both are made visible.
            if (CurrentModel.LayerNumbers.ViewDescriptionBg > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.ViewDescriptionBg))
                {
                    if (layerInfo[CurrentModel.LayerNumbers.ViewDescriptionBg].Name != "ViewDescription - Background")
                        Layer.SetName(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg, "ViewDescription - Background");

                    if (layerInfo[CurrentModel.LayerNumbers.ViewDescriptionBg].Type != "NFL")
                        Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg, "NFL");

                    if (layerInfo[CurrentModel.LayerNumbers.ViewDescriptionBg].Color != (int)Layer.Color.DarkRed)
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg, (int)Layer.Color.DarkRed);

                    if (!layerInfo[CurrentModel.LayerNumbers.ViewDescriptionBg].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg, true);
                }
                else
                {
                    Layer.SetName(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg, "ViewDescription - Background");
                    Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg, "NFL");
                    Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg, (int)Layer.Color.DarkRed);
                    Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg, true);
                }
            }

            if (CurrentModel.LayerNumbers.ViewDescriptionText > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.ViewDescriptionText))
                {
                    if (layerInfo[CurrentModel.LayerNumbers.ViewDescriptionText].Name != "ViewDescription - Text")
                        Layer.SetName(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText, "ViewDescription - Text");

                    if (layerInfo[CurrentModel.LayerNumbers.ViewDescriptionText].Type != "NFL")
                        Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText, "NFL");

                    if (layerInfo[CurrentModel.LayerNumbers.ViewDescriptionText].Color != (int)Layer.Color.Yellow)
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText, (int)Layer.Color.Yellow);

                    if (!layerInfo[CurrentModel.LayerNumbers.ViewDescriptionText].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText, true);
                }
                else
                {
                    Layer.SetName(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText, "ViewDescription - Text");
                    Layer.SetTypeName(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText, "NFL");
                    Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText, (int)Layer.Color.Yellow);
                    Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText, true);
                }
            }

            // The highlighted pad layer is changed only if its number is a key in the snapshot,
            // and it ends visible in either branch.
            if (CurrentModel.LayerNumbers.ViewDescriptionText > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.HighlightedPad))
                {
                    if (!layerInfo[CurrentModel.LayerNumbers.HighlightedPad].Visible)
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.HighlightedPad, true);
                    else
                        Layer.SetVisibility(CAMObject, CurrentModel.LayerNumbers.HighlightedPad, true);
                }
            }
            #endregion ViewDescription Layers

            // The border outline found in the scan is colored LightGray. Nothing happens if no BOL
            // or GM1 layer was found.
            if (CurrentModel.LayerNumbers.BorderOutline > 0)
            {
                if (layerInfo.ContainsKey(CurrentModel.LayerNumbers.BorderOutline))
                {
                    if (layerInfo[CurrentModel.LayerNumbers.BorderOutline].Color != (int)Layer.Color.LightGray)
                    {
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.BorderOutline, (int)Layer.Color.LightGray);
                    }
                    else
                    {
                        Layer.SetColor(CAMObject, CurrentModel.LayerNumbers.BorderOutline, (int)Layer.Color.LightGray);
                    }
                }
            }

            // All seven working layers are selected by a comma-separated list of their numbers and
            // then emptied. This removes elements left on them from earlier work.
            Selection.SelectLayers(CAMObject, CurrentModel.LayerNumbers.TopVisible + ", " +
                                            CurrentModel.LayerNumbers.BottomVisible + ", " +
                                            CurrentModel.LayerNumbers.TopHighlight + ", " +
                                            CurrentModel.LayerNumbers.BottomHighlight + ", " +
                                            CurrentModel.LayerNumbers.ViewDescriptionBg + ", " +
                                            CurrentModel.LayerNumbers.ViewDescriptionText + ", " +
                                            CurrentModel.LayerNumbers.HighlightedPad);

            Selection.DeleteSelected(CAMObject);

            // With clearLayers, the two component layers are also passed to Layer.Delete after the
            // working layers have been emptied.
            if (clearLayers)
            {
                if (CurrentModel.LayerNumbers.TopComponent > 0)
                    Layer.Delete(CAMObject, CurrentModel.LayerNumbers.TopComponent, false);

                if (CurrentModel.LayerNumbers.BottomComponent > 0)
                    Layer.Delete(CAMObject, CurrentModel.LayerNumbers.BottomComponent, false);
            }

            // Restores the running mode captured at the start of setup.
            Display.SetRunningMode(CAMObject, runType);
        }

        /// <summary>
        /// A nonzero cached value is returned as is. Otherwise the CAM is asked for its top
        /// component layer, and the slot above the highest loaded layer is used if it returns 0.
        /// That fallback slot is not checked for being empty. Only positive results are cached.
        /// </summary>
        public int GetTopComponentLayerNumber()
        {
            int topComponent = CurrentModel.LayerNumbers.TopComponent;
            if (topComponent == 0)
            {
                topComponent = Layer.GetTopComponentLayerNumber(CAMObject, true);
                if (topComponent == 0)
                {
                    topComponent = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                }
                if (topComponent > 0)
                {
                    CurrentModel.LayerNumbers.TopComponent = topComponent;
                }
            }
            return topComponent;
        }

        /// <summary>
        /// With nothing cached and no bottom component layer reported, the slot just above the top
        /// component layer is tried first. It is taken only if it has no name and no elements;
        /// otherwise the slot above the highest loaded layer is used. For example, a top component
        /// of 13 leads to a request for 14.
        /// </summary>
        public int GetBottomComponentLayerNumber()
        {
            int bottomComponent = CurrentModel.LayerNumbers.BottomComponent;
            if (bottomComponent == 0)
            {
                bottomComponent = Layer.GetBottomComponentLayerNumber(CAMObject, true);
                if (bottomComponent == 0)
                {
                    int requestComponent = GetTopComponentLayerNumber() + 1;
                    if (Layer.GetName(CAMObject, requestComponent) == "" && Layer.GetElementCount(CAMObject, requestComponent) == 0)
                    {
                        bottomComponent = requestComponent;
                    }
                    else
                    {
                        bottomComponent = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                    }
                }
                if (bottomComponent > 0)
                {
                    CurrentModel.LayerNumbers.BottomComponent = bottomComponent;
                }
            }
            return bottomComponent;
        }

        /// <summary>
        /// The top visible layer is first looked up by its name. If it is missing, the slot above
        /// the bottom component layer is tried, using the same empty-and-unnamed test. This may
        /// resolve both component layers first.
        /// </summary>
        public int GetTopVisibleLayerNumber()
        {
            int topVisible = CurrentModel.LayerNumbers.TopVisible;
            if (topVisible == 0)
            {
                topVisible = Layer.GetLayerNumberByName(CAMObject, "TopVisibleComponents");
                if (topVisible == 0)
                {
                    int requestVisible = GetBottomComponentLayerNumber() + 1;
                    if (Layer.GetName(CAMObject, requestVisible) == "" && Layer.GetElementCount(CAMObject, requestVisible) == 0)
                    {
                        topVisible = requestVisible;
                    }
                    else
                    {
                        topVisible = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                    }
                }
                if (topVisible > 0)
                {
                    CurrentModel.LayerNumbers.TopVisible = topVisible;
                }
            }
            return topVisible;
        }

        /// <summary>
        /// The bottom visible layer is looked up by name, or else placed just above the top visible
        /// layer if that slot is unnamed and empty, or else above the highest loaded layer.
        /// </summary>
        public int GetBottomVisibleLayerNumber()
        {
            int bottomVisible = CurrentModel.LayerNumbers.BottomVisible;
            if (bottomVisible == 0)
            {
                bottomVisible = Layer.GetLayerNumberByName(CAMObject, "BottomVisibleComponents");
                if (bottomVisible == 0)
                {
                    int requestVisible = GetTopVisibleLayerNumber() + 1;
                    if (Layer.GetName(CAMObject, requestVisible) == "" && Layer.GetElementCount(CAMObject, requestVisible) == 0)
                    {
                        bottomVisible = requestVisible;
                    }
                    else
                    {
                        bottomVisible = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                    }
                }
                if (bottomVisible > 0)
                {
                    CurrentModel.LayerNumbers.BottomVisible = bottomVisible;
                }
            }
            return bottomVisible;
        }

        /// <summary>
        /// The top highlight layer is looked up by name, or else placed just above the bottom
        /// visible layer under the same test. Through that call, an empty cache resolves the four
        /// layers below it in the chain first.
        /// </summary>
        public int GetTopHighlightedLayerNumber()
        {
            int topHighlight = CurrentModel.LayerNumbers.TopHighlight;
            if (topHighlight == 0)
            {
                topHighlight = Layer.GetLayerNumberByName(CAMObject, "TopSelectedComponents");
                if (topHighlight == 0)
                {
                    int requestHighlight = GetBottomVisibleLayerNumber() + 1;
                    if (Layer.GetName(CAMObject, requestHighlight) == "" && Layer.GetElementCount(CAMObject, requestHighlight) == 0)
                    {
                        topHighlight = requestHighlight;
                    }
                    else
                    {
                        topHighlight = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                    }
                }
                if (topHighlight > 0)
                {
                    CurrentModel.LayerNumbers.TopHighlight = topHighlight;
                }
            }
            return topHighlight;
        }

        /// <summary>
        /// The bottom highlight layer is the last link in the chain. It is looked up by name, or
        /// else placed just above the top highlight layer if that slot is free, or else above the
        /// highest loaded layer. A positive result is cached like the others.
        /// </summary>
        public int GetBottomHighlightedLayerNumber()
        {
            int bottomHighlight = CurrentModel.LayerNumbers.BottomHighlight;
            if (bottomHighlight == 0)
            {
                bottomHighlight = Layer.GetLayerNumberByName(CAMObject, "BottomSelectedComponents");
                if (bottomHighlight == 0)
                {
                    int requestHighlight = GetTopHighlightedLayerNumber() + 1;
                    if (Layer.GetName(CAMObject, requestHighlight) == "" && Layer.GetElementCount(CAMObject, requestHighlight) == 0)
                    {
                        bottomHighlight = requestHighlight;
                    }
                    else
                    {
                        bottomHighlight = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                    }
                }
                if (bottomHighlight > 0)
                {
                    CurrentModel.LayerNumbers.BottomHighlight = bottomHighlight;
                }
            }
            return bottomHighlight;
        }
    }
}
