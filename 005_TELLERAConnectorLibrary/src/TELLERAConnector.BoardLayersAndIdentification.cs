using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using TELLERAFileSystem;
using CAMIntegration;
using CustomWidgets;

namespace TELLERAConnectorLibrary
{
    /// <summary>
    /// The implementation of TELLERA Smart Component Identifier Backend.
    /// </summary>
    public partial class TELLERAConnector
    {
        /// <summary>
        /// Gets or Set a internal temporary layer number, used for showing a generic dark
        /// ractangle used to display text on screen
        /// </summary>
        public int GetViewDescriptionBgLayerNumber()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.ViewDescriptionBg;

            // Zero means not yet assigned. A layer found by name is reused first, so a project
            // that reopens picks up the layer it left behind.
            if (layer == 0)
            {
                //Get Layer by name
                layer = Layer.GetLayerNumberByName(CAMObject, "ViewDescription - Background");

                if (layer == 0)
                {
                    // Temporary layers are allocated in a chain: highlighted bottom, then
                    // background, then text, then pads. Each one prefers the slot right after the
                    // previous layer, and only if that slot has no name and no elements.
                    int tempLayer = GetBottomHighlightedLayerNumber() + 1;
                    if (Layer.GetName(CAMObject, tempLayer) == String.Empty && Layer.GetElementCount(CAMObject, tempLayer) == 0)
                    {
                        //Empty Layer
                        layer = tempLayer;
                    }
                    else
                    {
                        //Get last loaded layer
                        layer = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                    }
                }
                
                // A result of zero is not cached, so the next call searches again.
                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.ViewDescriptionBg = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets or Set a internal temporary layer number, used for showing text on screen via polyline
        /// </summary>
        /// <returns></returns>
        public int GetViewDescriptionTextLayerNumber()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.ViewDescriptionText;

            if (layer == 0)
            {
                //Get Layer by name
                layer = Layer.GetLayerNumberByName(CAMObject, "ViewDescription - Text");

                if (layer == 0)
                {
                    // Calling the background getter first means the background layer is allocated
                    // before the text layer, so the text layer sits above it.
                    int tempLayer = GetViewDescriptionBgLayerNumber() + 1;
                    if (Layer.GetName(CAMObject, tempLayer) == String.Empty && Layer.GetElementCount(CAMObject, tempLayer) == 0)
                    {
                        //Empty Layer
                        layer = tempLayer;
                    }
                    else
                    {
                        //Get last loaded layer
                        layer = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                    }
                }
                
                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.ViewDescriptionText = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets or Set a internal temporary layer number, used for showing pads that require identification
        /// </summary>
        /// <returns></returns>
        public int GetHighlightedPadLayerNumber()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.HighlightedPad;

            if (layer == 0)
            {
                //Get Layer by name
                layer = Layer.GetLayerNumberByName(CAMObject, "Pads Pending Identification");

                if (layer == 0)
                {
                    // Ordering after the text layer keeps the pending-pad layer above the
                    // description layers.
                    int tempLayer = GetViewDescriptionTextLayerNumber() + 1;
                    if (Layer.GetName(CAMObject, tempLayer) == String.Empty && Layer.GetElementCount(CAMObject, tempLayer) == 0)
                    {
                        //Empty Layer
                        layer = tempLayer;
                    }
                    else
                    {
                        //Get last loaded layer
                        layer = Layer.GetHighestLoadedLayer(CAMObject) + 1;
                    }
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.HighlightedPad = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Top Solder Mask Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetTopSolderMaskLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.TopSolderMask;

            //Get Layer by promp match
            if (layer == 0)
            {
                // The layer is detected through the CAM layer prompt match first, and the layer
                // name is only used as a fallback.
                layer = Layer.GetTopSMLayerNumber(CAMObject);
            }

			//Get Layer by name
			if (layer == 0)
            {
                layer = Layer.GetLayerNumberByName(CAMObject, "TopSolderMask");
            }
            
            if (layer > 0)
            {
                //Save Layer
                CurrentModel.LayerNumbers.TopSolderMask = layer;
            }

            return layer;
        }

        /// <summary>
        /// Gets Bottom Solder Mask Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetBottomSolderMaskLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.BottomSolderMask;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetBottomSMLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    layer = Layer.GetLayerNumberByName(CAMObject, "BottomSolderMask");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.BottomSolderMask = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Top Solder Paste Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetTopSolderPasteLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.TopSolderPaste;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetTopSPLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    // The name fallback looks for the solder mask name, so a board without a paste
                    // match shares the mask layer.
                    layer = Layer.GetLayerNumberByName(CAMObject, "TopSolderMask");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.TopSolderPaste = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Bottom Solder Paste Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetBottomSolderPasteLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.BottomSolderPaste;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetBottomSPLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    // Like the top paste, this falls back to the bottom solder mask name.
                    layer = Layer.GetLayerNumberByName(CAMObject, "BottomSolderMask");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.BottomSolderPaste = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Top Copper Paste  Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetTopCopperPasteLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.TopCopperPaste;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetTopCPLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    layer = Layer.GetLayerNumberByName(CAMObject, "TopCopper");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.TopCopperPaste = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Bottom Copper Paste Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetBottomCopperPasteLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.BottomCopperPaste;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetBottomCPLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    layer = Layer.GetLayerNumberByName(CAMObject, "BottomCopper");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.BottomCopperPaste = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Top Silk Screen Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetTopSilkScreenLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.TopSilkScreen;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetTopSKLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    layer = Layer.GetLayerNumberByName(CAMObject, "TopSilkScreen");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.TopSilkScreen = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Bottom Silk Screen Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetBottomSilkScreenLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.BottomSilkScreen;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetBottomSKLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    layer = Layer.GetLayerNumberByName(CAMObject, "BottomSilkScreen");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.BottomSilkScreen = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Top Stencil Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetTopStencilLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.TopStencil;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetTopSTLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    layer = Layer.GetLayerNumberByName(CAMObject, "TopStencil");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.TopStencil = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Bottom Stencil Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetBottomStencilLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.BottomStencil;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetBottomSTLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    layer = Layer.GetLayerNumberByName(CAMObject, "BottomStencil");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.BottomStencil = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Gets Border Outline Layer Number
        /// </summary>
        /// <returns></returns>
        public int GetBorderOutlineLayer()
        {
            //Get Stored Layer
            int layer = CurrentModel.LayerNumbers.BorderOutline;

            if (layer == 0)
            {
                //Get Layer by promp match
                layer = Layer.GetBorderOutlineLayerNumber(CAMObject);

                //Get Layer by name
                if (layer == 0)
                {
                    layer = Layer.GetLayerNumberByName(CAMObject, "BoardOutline");
                }

                if (layer > 0)
                {
                    //Save Layer
                    CurrentModel.LayerNumbers.BorderOutline = layer;
                }
            }

            return layer;
        }

        /// <summary>
        /// Captures view state into the working area object and cleans the temporary layers
        /// </summary>
        public void CloseCurrentSmartProject()
        {
            // The colour mode is switched back before the view is captured, so the stored view
            // reflects normal colours.
            SwitchLayers2ColorMode();

            //No layers loaded, reset to a default view
            if (Layer.GetHighestLoadedLayer(CAMObject) == 0)
            {
                // With no layers loaded, ZoomAll has nothing to fit. A fixed zoom and a centre at
                // the origin are used instead, and the working-area view is left unchanged.
                Display.SetZoom(CAMObject, "0.5");
                Display.SetViewCenter(CAMObject, "0", "0", CurrentModel.Units);
            }
            else
            {
                // All layers are made visible before ZoomAll, so the stored zoom and centre cover
                // the whole board and not only the temporary layers.
                Layer.VisibilityAllLayers(CAMObject, Layer.Visibility.Visible);

                //Zoom to visible area
                Display.ZoomAll(CAMObject, false);

                //Get Zoom Level and Center
                CurrentWorkingArea.Center = string.Join(", ", Display.GetViewCenter(CAMObject, CurrentModel.Units));
                CurrentWorkingArea.ZoomLevel = Utility.ConvertString2Double(Display.GetZoom(CAMObject));
            }

            //Clear Temporary Layers
            if (CurrentModel.LayerNumbers.TopComponent > 0 && !CurrentModel.OdbPP)
            {
                if (!CurrentModel.OdbPP)
                {
                    // On ODB++ boards the component layers are never restored here or reset to
                    // zero, so their layer numbers survive the close.
                    Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.TopComponent);
                }

                CurrentModel.LayerNumbers.TopComponent = 0;
            }

            if (CurrentModel.LayerNumbers.BottomComponent > 0 && !CurrentModel.OdbPP)
            {
                if (!CurrentModel.OdbPP)
                {
                    Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.BottomComponent);
                }

                CurrentModel.LayerNumbers.BottomComponent = 0;
            }

            if (CurrentModel.LayerNumbers.TopVisible > 0)
            {
                // Each restored layer is reset to zero so the getters allocate it again on the
                // next project.
                Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.TopVisible);
                CurrentModel.LayerNumbers.TopVisible = 0;
            }

            if (CurrentModel.LayerNumbers.BottomVisible > 0)
            {
                Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.BottomVisible);
                CurrentModel.LayerNumbers.BottomVisible = 0;
            }

            if (CurrentModel.LayerNumbers.TopHighlight > 0)
            {
                Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.TopHighlight);
                CurrentModel.LayerNumbers.TopHighlight = 0;
            }

            if (CurrentModel.LayerNumbers.BottomHighlight > 0)
            {
                Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.BottomHighlight);
                CurrentModel.LayerNumbers.BottomHighlight = 0;
            }

            if (CurrentModel.LayerNumbers.ViewDescriptionBg > 0)
            {
                Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionBg);
                CurrentModel.LayerNumbers.ViewDescriptionBg = 0;
            }

            if (CurrentModel.LayerNumbers.ViewDescriptionText > 0)
            {
                Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.ViewDescriptionText);
                CurrentModel.LayerNumbers.ViewDescriptionText = 0;
            }

            if (CurrentModel.LayerNumbers.HighlightedPad > 0)
            {
                Layer.RestoreLayer(CAMObject, CurrentModel.LayerNumbers.HighlightedPad);
                CurrentModel.LayerNumbers.HighlightedPad = 0;
            }
        }

        public void StartOverSmartProject()
        {
            ClearHighlightedComponents();
            ClearVisibleComponents();
            ClearSmartComponents();

            // The component collections are cleared before the temporary layers are restored and
            // the view is captured. The layer list is cleared last, after the restore has used the
            // layer numbers.
            CloseCurrentSmartProject();

            ClearLayerList();
        }

        /// <summary>
        /// Procedure only works with the list of Top or Bottom Layer in CheckList
        /// </summary>
        /// <returns></returns>
        public string IdentifyComponentFromSelected()
        {
            SmartComponent ownerSmartComponent = null;

            // Both early exits clear any highlight, so a stale component is never left highlighted
            // after a failed inspect.
            if (!Selection.HasSomethingSelected(CAMObject))
            {
                NoHighlightedComponent();
                return "Select a Footprint on ‘TopVisibleComponents’ or ‘BottomVisibleComponents’ layers then press the button 'Inspect component' again.";
            }

            int currentLayerNumber = Layer.GetCurrent(CAMObject);
            Selection.SelectionProperties properties = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

            //Check if more than one component was selected
            List<PCBElementLocation> selectedPads = Utility.ParseCenterElementLocation(Selection.GetElementSelectedCenter(CAMObject, CurrentModel.Units));
            // More than one selected centre is treated as more than one component, and the method
            // returns without changing the highlight.
            if (selectedPads.Count > 1)
            {
                return "This feature is only valid for one component selected.";
            }

            //Check if selection is on a layer that can be identified
            if (currentLayerNumber == GetTopComponentLayerNumber() || currentLayerNumber == GetTopVisibleLayerNumber() || currentLayerNumber == GetTopHighlightedLayerNumber() ||
                currentLayerNumber == GetBottomComponentLayerNumber() || currentLayerNumber == GetBottomVisibleLayerNumber() || currentLayerNumber == GetBottomHighlightedLayerNumber())
            {
                //Try Find reference designator
                if (properties.RefDes.Equals(String.Empty))
                {
                    //EDGE CASE - OFF PAD SELECTION, try selecting by location
                    var sm = from x in CurrentModel.SmartComponents
                             where x.Value.Locations.Any<PCBElementLocation>(l => l.X == properties.CenterX && l.Y == properties.Y2)
                             select x.Value;

                    if (sm.Count<SmartComponent>() > 0)
                    {
                        ownerSmartComponent = sm.First();
                    }
                }
                else
                {
                    // The indexer throws if the reference designator is not a key in
                    // SmartComponents.
                    ownerSmartComponent = CurrentModel.SmartComponents[properties.RefDes];
                }
            }

            // The existing highlight is cleared whether or not a component was found, so only the
            // new one remains highlighted.
            NoHighlightedComponent();

            if (ownerSmartComponent != null)
            {
                AddHighlightedComponent(PCBDataItem.BuildFromSmartComponent(ownerSmartComponent));
                SingleHighlightedComponent(ownerSmartComponent);
                return String.Empty;
            }

            return "No component was selected. This feature only works if you select a single component from ‘TopVisibleComponents’ or ‘BottomVisibleComponents’ layers.";
        }

        /// <summary>
        /// Usefull when user inspects cursor position after the Definition process.
        /// Intended to be used with ctrl + Enter after a Cursor inspection.
        /// </summary>
        /// <param name="cursorPosition"></param>
        /// <returns></returns>
        public bool GetSmartComponentFromCursor(string cursorPosition)
        {
            bool result = false;

            //Split into X and Y positions
            string[] position = cursorPosition.Split(',');
            // Input must be exactly "x, y". Any other shape returns false and leaves the
            // visibility, selection and highlight untouched.
            if (position.Length == 2)
            {
                SmartComponent ownerSmartComponent = null;

                //Parse values - WARNING: these values are doubles converted to string
                double x = Utility.ConvertString2Double(position[0].Trim());
                double y = Utility.ConvertString2Double(position[1].Trim());

                //Set filter to Top or Bottom Smt Layer
                string previousLayerVisibility = Layer.GetVisibleLayers(CAMObject);
                // The first pick also includes the pad-component layers when they are set, so a
                // click on a bare pad can still resolve through its location.
                string smtLayerFilter = GetTopVisibleLayerNumber().ToString() + ", " + GetBottomVisibleLayerNumber().ToString();

                if (GetPadComponentLayer(1) > 0)
                {
                    smtLayerFilter += ", " + GetPadComponentLayer(1).ToString();
                }

                if (GetPadComponentLayer(-1) > 0)
                {
                    smtLayerFilter += ", " + GetPadComponentLayer(-1).ToString();
                }

                Layer.MakeOnlyVisible(CAMObject, smtLayerFilter);
                Layer.OnlyCurrentLayer(CAMObject, false);

                //Select pads
                Selection.Clear(CAMObject);
                // Hidden layers are excluded, so this picks the closest element only among the
                // filtered layers.
                Selection.SelectClosest(CAMObject, "Add", x, y, false, false, CurrentModel.Units);

                //Try finding smtcomponent
                if (Selection.HasSomethingSelected(CAMObject) == true)
                {
                    ownerSmartComponent = GetSmartComponentFromSelected();

                    //extended search
                    if (ownerSmartComponent == null)
                    {
                        // The fallback only changes visibility and reuses the existing selection,
                        // so it only helps if that selection's properties change with what is
                        // visible.
                        smtLayerFilter = GetTopVisibleLayerNumber().ToString() + ", " + GetBottomVisibleLayerNumber().ToString();
                        Layer.MakeOnlyVisible(CAMObject, smtLayerFilter);

                        //try again
                        ownerSmartComponent = GetSmartComponentFromSelected();
                    }

                    if (ownerSmartComponent != null)
                    {
                        result = true;
                    }
                }

                //Restore layer data
                Layer.OnlyCurrentLayer(CAMObject, true);
                Layer.MakeOnlyVisible(CAMObject, previousLayerVisibility);
                Selection.Clear(CAMObject);

                if (ownerSmartComponent != null)
                {
                    AddHighlightedComponent(PCBDataItem.BuildFromSmartComponent(ownerSmartComponent));
                    SingleHighlightedComponent(ownerSmartComponent);
                }
            }

            return result;
        }

        public SmartComponent GetSmartComponentFromSelected()
        {
            SmartComponent ownerSmartComponent = null;
            Selection.SelectionProperties properties = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

            // A non-empty reference designator is looked up directly, and the indexer throws if it
            // is not a key.
            if (properties.RefDes != "")
            {
                ownerSmartComponent = CurrentModel.SmartComponents[properties.RefDes];
            }
            else if (properties.DCode == UNDISCOVERED_SPOT_DCODE.ToString())
            {
                //Edge Case - SMT pad without component (Not Identified)
                var smC = from c in CurrentModel.SmartComponents
                          where c.Value.FirstLocation.X == properties.CenterX && c.Value.FirstLocation.Y == properties.Y2
                          select c.Value;

                List<SmartComponent> matchedSmC = smC.ToList<SmartComponent>();

                if (matchedSmC.Count != 0)
                    ownerSmartComponent = matchedSmC[0];
            }
            else
            {
                //EDGE CASE - OFF PAD SELECTION, try selecting by pad locations pointer
                var sm = from c in CurrentModel.SmartComponents
                         where c.Value.AllPads.Where(pad => pad.d_centerX == Utility.ConvertString2Double(properties.CenterX) && pad.d_centerY == Utility.ConvertString2Double(properties.CenterY) && pad.dCode == properties.DCode).Count() != 0
                         select c.Value;
                
                List<SmartComponent> matchedSmC = sm.ToList<SmartComponent>();

                if (matchedSmC.Count != 0)
                    ownerSmartComponent = matchedSmC[0];
            }

            return ownerSmartComponent;
        }

        /// <summary>
        /// Detects the on layer the pad footprint overlays with
        /// </summary>
        /// <returns></returns>
        public int GetPadComponentLayer(int side)
        {
            // Side 1 means the top side and -1 the bottom side. Any other side, or any other
            // PadComponentLayer value, gives 0, which means no pad layer. The stored number is
            // returned as is, so it is 0 until the matching getter has run.
            if (side == 1 && PadComponentLayer == "SM")
            {
                return CurrentModel.LayerNumbers.TopSolderMask;
            }

            if (side == -1 && PadComponentLayer == "SM")
            {
                return CurrentModel.LayerNumbers.BottomSolderMask;
            }

            if (side == 1 && PadComponentLayer == "SP")
            {
                return CurrentModel.LayerNumbers.TopSolderPaste;
            }

            if (side == -1 && PadComponentLayer == "SP")
            {
                return CurrentModel.LayerNumbers.BottomSolderPaste;
            }

            return 0;
        }

        /// <summary>
        /// Tries Identifing the component's pads
        /// 
        /// rangeMultiplyer is used to try to identify pads that are not directly centered in the component boundaries, if none matches the component
        /// will have empty array pointers, if one pad matches and has mutiple orientations then it will have one result per position, the system may get
        /// confused when searching for multiple orientation, due to duplicate results on multiple components, this function tries to binder that issue.
        /// </summary>
        /// <param name="ScMpn"></param>
        /// <param name="retries"></param>
        /// <returns></returns>
        private List<PCBElement> ExtractPads4ComponentMPN(IReadOnlyList<SmartComponent> ScMpn, int retries = 0, Action<string, string, string> logCallback = null)
        {
            List<PCBElement> results = new List<PCBElement>();

            // Recursion ends once retries reaches the list size, so each component with this part
            // number is tried at most once as the measuring sample. An empty list returns no pads.
            if (ScMpn.Count == 0 || (ScMpn.Count <= retries && retries > 0))
            {
                return results;
            }

            // Only one component is measured. Its pads, taken relative to it, become the footprint
            // that AutoIdentifyMPNPads copies onto every component sharing the part number.
            SmartComponent sc = ScMpn[retries];

            Selection.SetSelectionCriteria(CAMObject, "Any");
            int selectFromLayer = GetPadComponentLayer(sc.PnpElement.ISide);
            // A zero width or length would give a degenerate search box. A side with no
            // pad-component layer gives selectFromLayer 0. In either case no region is searched
            // and an empty list is returned.
            if (sc.BomElement.D_Width != 0 && sc.BomElement.D_Lenght != 0 && selectFromLayer > 0)
            {
                List<PCBElementLocation> ExtractedLocations = new List<PCBElementLocation>();

                double minX;
                double minY;

                double maxX;
                double maxY;

                try
                {
                    // The box is centred on the first placement and sized from the BOM body
                    // dimensions, then enlarged to contain the body rotated by the placement
                    // orientation. For example, a 2 x 1 body at 90 degrees gives a box 1 wide and
                    // 2 tall.
                    GetRotatedBoundingBox(
                        sc.FirstLocation.D_LocationX - sc.BomElement.D_Width / 2,
                        sc.FirstLocation.D_LocationY - sc.BomElement.D_Lenght / 2,
                        sc.FirstLocation.D_LocationX + sc.BomElement.D_Width / 2,
                        sc.FirstLocation.D_LocationY + sc.BomElement.D_Lenght / 2,
                        sc.PnpElement.D_Orientation,
                        out minX,
                        out minY,
                        out maxX,
                        out maxY
                    );



                    if (Selection.SelectByIntersectionRegion(CAMObject, selectFromLayer, minX, minY, maxX, maxY, CurrentModel.Units) > 0)
                    {
                        ExtractedLocations = Utility.ParseCenterElementLocation(Selection.GetElementSelectedCenter(CAMObject, CurrentModel.Units));

                        //Remove pads used by other components with greater matching quality
                        List<PadMatchResult> conflicts = Utility.FindPadConflicts(ExtractedLocations, CurrentModel.SmartComponents);

                        if (conflicts.Count > 0)
                        {
                            foreach (PadMatchResult pmr in conflicts)
                            {
                                Selection.SelectClosest(CAMObject, "New", pmr.SelectedLocation.D_LocationX, pmr.SelectedLocation.D_LocationY, false, false, CurrentModel.Units);
                                Selection.SelectionProperties prop = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

                                //identify winner - but winner may not have all needed pads
                                SmartComponent winner = Utility.FindBestMatch(pmr.OwnerComponent, sc, pmr.SelectedLocation, Utility.ConvertString2Double(prop.X1) - Utility.ConvertString2Double(prop.X2), Utility.ConvertString2Double(prop.Y1) - Utility.ConvertString2Double(prop.Y2));

                                //if null, take it back and retry
                                if (winner == null)
                                {
                                    if (logCallback != null)
                                    {
                                        logCallback("Debug", "Conflict found on PAD centered in x: " + prop.CenterX + " y: " + prop.CenterY + " between SmartComponent " + pmr.OwnerComponent.ReferenceDesignator + " and " + sc.ReferenceDesignator, "Conflict could not be solved");
                                    }

                                    ExtractedLocations.Clear();

                                    //first try solving overwrite it if does not find any available pads
                                    if ((ScMpn.Count > 1))
                                    {
                                        // Retrying moves the measurement to the next component
                                        // with the same part number (ScMpn[retries + 1]). The log
                                        // callback is not passed on, so conflicts in deeper
                                        // retries are not logged. Every component in the list
                                        // failing returns an empty list.
                                        return ExtractPads4ComponentMPN(ScMpn, retries + 1);
                                    }

                                    break;
                                }

                                if (winner == pmr.OwnerComponent)
                                {
                                    if (logCallback != null)
                                    {
                                        logCallback("Debug", "Conflict found on PAD centered in x: " + prop.CenterX + " y: " + prop.CenterY + " between SmartComponent " + pmr.OwnerComponent.ReferenceDesignator + " and " + sc.ReferenceDesignator, "Conflict solved, pad was assigned to " + winner.ReferenceDesignator);
                                    }

                                    // The other component keeps the pad, so it is dropped from
                                    // this component's extraction. It will therefore be missing
                                    // from the footprint copied to every component sharing the
                                    // part number.
                                    ExtractedLocations.Remove(pmr.SelectedLocation);
                                }
                                else
                                {
                                    if (logCallback != null)
                                    {
                                        logCallback("Debug", "Conflict found on PAD centered in x: " + prop.CenterX + " y: " + prop.CenterY + " between SmartComponent " + pmr.OwnerComponent.ReferenceDesignator + " and " + sc.ReferenceDesignator, "Conflict solved, pad was assigned to " + winner.ReferenceDesignator);
                                    }

                                    //Remove from previous solution
                                    RemovePadFromSmartComponent(pmr.SelectedLocation, pmr.OwnerComponent);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A conflict left half solved gives no footprint rather than a wrong one.
                    ExtractedLocations.Clear();
                    if (logCallback != null) { logCallback("ERROR", "ExtractPads4ComponentMPN: " + ex.Message, ex.StackTrace); }
                }

                // Making the pad layer current before SelectClosest confines the proximity picks
                // below to that layer.
                Layer.SetCurrent(CAMObject, selectFromLayer);
                Selection.Clear(CAMObject);

                //Isolate 
                foreach (PCBElementLocation pe in ExtractedLocations)
                {
                    // Offsets are taken relative to the first placement, not to the box centre, so
                    // they only carry over to other placements measured from the same reference
                    // point.
                    double xRel = pe.D_LocationX - sc.FirstLocation.D_LocationX;
                    double yRel = pe.D_LocationY - sc.FirstLocation.D_LocationY;

                    // The negated orientation rotates each offset back to zero degrees. For
                    // example, at 90 degrees an offset of (0, 1) becomes (1, 0).
                    // AutoIdentifyMPNPads applies each component's own orientation again.
                    double angle = (Math.PI * (sc.PnpElement.D_Orientation * -1)) / 180.0;

                    //Select by proximity
                    Selection.SelectClosest(CAMObject, "New", pe.D_LocationX, pe.D_LocationY, false, false, CurrentModel.Units);

                    if (Selection.HasSomethingSelected(CAMObject) == true)
                    {
                        Selection.SelectionProperties prop = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

                        /*
                        relX = center relative to component original bounding box
                        relY = center relative to component original bounding box
                        Xrotated = cos(angle)*relX - sin(angle)*relY 
                        Yrotated = sin(angle)*relX + cos(angle)*relY 
                        */

                        PCBElement pad = new PCBElement();

                        pad.refDes = "";

                        pad.centerX = ((Math.Cos(angle) * xRel) - (Math.Sin(angle) * yRel)).ToString();
                        pad.centerY = ((Math.Sin(angle) * xRel) + (Math.Cos(angle) * yRel)).ToString();

                        pad.dCode = prop.DCode;
                        // int.Parse throws on a layer property that is not a plain integer. This
                        // part of the loop is not covered by the catch above.
                        pad.layer = int.Parse(prop.Layer);
                        pad.type = prop.Type;
                        // Width and length are the absolute spans of the selected element's
                        // extents, so they do not depend on the order in which the corners are
                        // reported.
                        pad.d_width = Math.Abs(Utility.ConvertString2Double(prop.X2) - Utility.ConvertString2Double(prop.X1));
                        pad.d_lenght = Math.Abs(Utility.ConvertString2Double(prop.Y2) - Utility.ConvertString2Double(prop.Y1));

                        results.Add(pad);
                    }
                }

                Selection.Clear(CAMObject);
            }

            return results;
        }

        public void AutoIdentifyMPNPads(string mpn, Action<string, string, string> logCallback = null)
        {
            IReadOnlyList<SmartComponent> ScMpn = GetSmartComponentsByMpn(mpn);
            List<PCBElement> results = ExtractPads4ComponentMPN(ScMpn, 0, logCallback);

            //Assign pads to components
            if (results.Count > 0)
            {

                // Pads are recomputed for every component sharing the part number, including the
                // measured one. Existing pads are discarded first, and one pad list is kept per
                // placement location.
                foreach (SmartComponent sc in ScMpn)
                {
                    //reset pads
                    sc.Pads.Clear();

                    for (int i = 0; i < sc.Locations.Count; i++)
                    {
                        sc.Pads.Add(new List<PCBElement>());
                    }

                    foreach (PCBElement pad in results)
                    {
                        // This rotates the zero-degree offset back to each component's own
                        // orientation. That is the inverse of the negated angle used during
                        // extraction.
                        double angle = Math.PI * Utility.ConvertString2Double(sc.PnpElement.Orientation) / 180.0;

                        /*
                        Xrotated = cos(angle)*relX - sin(angle)*relY 
                        Yrotated = sin(angle)*relX + cos(angle)*relY 
                        */

                        double _x = Math.Cos(angle) * pad.d_centerX - Math.Sin(angle) * pad.d_centerY;
                        double _y = Math.Sin(angle) * pad.d_centerX + Math.Cos(angle) * pad.d_centerY;

                        for (int i = 0; i < sc.Locations.Count; i++)
                        {
                            PCBElement _pad = new PCBElement();

                            _pad.centerX = (sc.Locations[i].D_LocationX + _x).ToString();
                            _pad.centerY = (sc.Locations[i].D_LocationY + _y).ToString();
                            _pad.type = pad.type;
                            _pad.refDes = sc.ReferenceDesignator;
                            // The pad layer is always the solder mask layer of the component's
                            // side, whatever layer the pads were selected from. A side other than
                            // 1 or -1 gets layer 0.
                            _pad.layer = sc.PnpElement.ISide == 1 ? GetTopSolderMaskLayer() : (sc.PnpElement.ISide == -1 ? GetBottomSolderMaskLayer() : 0);
                            _pad.dCode = pad.dCode;

                            // Before the pad is added, any other component already holding a pad
                            // at this spot loses it. Each component that lost a pad is logged, and
                            // on non-ODB++ boards its footprint is redrawn.
                            List<SmartComponent> conflictingSCs = Utility.RemovePadConflictsByIndex(CurrentModel.SmartComponents, _pad);

                            foreach (SmartComponent conflictSC in conflictingSCs)
                            {
                                if (logCallback != null)
                                {
                                    logCallback("Debug", "Conflict found on PAD centered in x: " + _pad.centerX + " y: " + _pad.centerY + " between SmartComponent " + conflictSC.ReferenceDesignator + " and " + sc.ReferenceDesignator, "Pad removed from " + conflictSC.ReferenceDesignator);
                                }

                                if (!CurrentModel.OdbPP)
                                {
                                    RegenerateComponentFootprint(conflictSC);
                                }
                            }

                            sc.Pads[i].Add(_pad);
                        }
                    }

                    //Remove pads color area with drills
                    ExcludePadsFromThtComponents(sc);
                }
            }
        }

        private void RemovePadFromSmartComponent(PCBElementLocation pad, SmartComponent smartComponent)
        {
            // The index is looked up in the first location's list only and then removed from every
            // list. This relies on all location lists holding pads in the same order. It throws if
            // Pads is empty, and RemoveAt throws when no pad matches (index -1).
            int index = smartComponent.Pads.FirstOrDefault().FindIndex(x => x.d_centerX == pad.D_LocationX && x.d_centerY == pad.D_LocationY);

            foreach (List<PCBElement> _plist in smartComponent.Pads)
            {
                _plist.RemoveAt(index);
            }

            RegenerateComponentFootprint(smartComponent);
        }
    }
}
