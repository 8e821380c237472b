/*
 * Drives a CAM session through CAMObject: it zooms the view on highlighted or current-layer
 * content, decides which layers are shown for a board side, switches layer colours between a
 * colour view and a dark view, saves and restores layer attributes, and turns recognised
 * components back into spot markers. Most methods select content, read the selection's bounds, and
 * then act on them, so the CAM selection and the current layer are shared state; several save the
 * current layer first and set it back at the end. The ViewMode string ("COLOR" or "DARK") is
 * written by the two mode switches and read by the visibility methods. A layer number from
 * CurrentModel.LayerNumbers is skipped whenever it is not positive.
 */
using CAMIntegration;
using CustomWidgets;
using TELLERAFileSystem;
using System;
using System.Collections.Generic;
using System.Linq;
using Side = TELLERAFileSystem.PCBLayer.Side;

namespace TELLERAConnectorLibrary
{
    public partial class TELLERAConnector
    {
        /// <summary>
        /// Zooms to the content of the top and bottom highlighted layers. With zoomOnMasterPCB,
        /// only content that intersects CurrentModel.SinglePcbArea counts: it is copied onto a
        /// scratch layer, the bounds are measured there, and the scratch layer is then deleted.
        /// With zoomOnMasterPCB and defaultRegion together, a fixed square around the centre is
        /// used instead of the bounding box. The selection is cleared at the end on every path.
        /// </summary>
        public void ZoomOnHighlighted(bool defaultRegion = false, bool zoomOnMasterPCB = false)
        {
            int layer_top = GetTopHighlightedLayerNumber();
            int layer_bottom = GetBottomHighlightedLayerNumber();
            // Computed on both paths, but only the master-PCB path uses this layer, as a scratch
            // layer.
            int layer_new = GetNextAvailableLayerNumber();

            if (zoomOnMasterPCB)
            {
                /* Obtiene información de la capa activa */
                int curLayer = Layer.GetCurrent(CAMObject);

                // Captured before the scratch layer exists, so the MakeOnlyVisible call below puts
                // back the same visible set and adds only the scratch layer.
                string visibleLayers = GetVisibleLayers();

                /* Crea una nueva capa con componentes dentro del area de PCB */
                Selection.SelectByIntersectionRegion(CAMObject, layer_top, (double)CurrentModel.SinglePcbArea.X, (double)CurrentModel.SinglePcbArea.Y, (double)(CurrentModel.SinglePcbArea.X + CurrentModel.SinglePcbArea.Width), (double)(CurrentModel.SinglePcbArea.Y + CurrentModel.SinglePcbArea.Height), CurrentModel.Units);
                // The hits from the top layer are copied onto the scratch layer, so the bounds can
                // later be taken from both sides together.
                Tool.ReplicateSelected(CAMObject, layer_new);

                // Same rectangle, given as corners (X, Y) and (X+Width, Y+Height); for example, an
                // area with X=10, Y=5, Width=50, Height=30 gives the corners (10, 5) and (60, 35).
                Selection.SelectByIntersectionRegion(CAMObject, layer_bottom, (double)CurrentModel.SinglePcbArea.X, (double)CurrentModel.SinglePcbArea.Y, (double)(CurrentModel.SinglePcbArea.X + CurrentModel.SinglePcbArea.Width), (double)(CurrentModel.SinglePcbArea.Y + CurrentModel.SinglePcbArea.Height), CurrentModel.Units);
                Tool.ReplicateSelected(CAMObject, layer_new);

                Layer.SetVisibility(CAMObject, layer_new, true);
                // A "New" selection of the whole scratch layer replaces the per-side selections,
                // so the check below sees exactly the copied content of both sides.
                Selection.SelectLayer(CAMObject, layer_new, "New");
                Layer.MakeOnlyVisible(CAMObject, visibleLayers + ", " + layer_new);
                /*Restaura el estado inicial */
                /* Coloca la última capa creada */
                Layer.SetCurrent(CAMObject, curLayer);
            }
            else
            {
                // Without the area limit, both highlighted layers are selected directly as a list
                // such as "14, 15".
                Selection.SelectLayers(CAMObject, layer_top.ToString() + ", " + layer_bottom.ToString());
            }

            // When nothing is selected, the view is left as it was.
            if (Selection.HasSomethingSelected(CAMObject))
            {
                // The bounds are read while the selection still refers to the scratch-layer
                // content; the scratch layer is deleted only afterwards.
                Selection.SelectionProperties properties = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
                if (zoomOnMasterPCB)
                {
                    /* Elimina la capa creada */
                    Layer.Delete(CAMObject, layer_new, false);
                }

                if (defaultRegion && zoomOnMasterPCB)
                {
                    // Only the centre of the selection is used here; the square's size comes from
                    // ZoomOnComponentWithDefaultRegion.
                    ZoomOnComponentWithDefaultRegion(Utility.ConvertString2Double(properties.CenterX), Utility.ConvertString2Double(properties.CenterY));
                }
                else
                {
                    // Zooms to the selection's bounding box, with its string corners converted to
                    // numbers.
                    Display.ZoomOnRegion(CAMObject, Utility.ConvertString2Double(properties.X1), Utility.ConvertString2Double(properties.Y1), Utility.ConvertString2Double(properties.X2), Utility.ConvertString2Double(properties.Y2), CurrentModel.Units);
                }
            }
            Selection.Clear(CAMObject);
        }

        /// <summary>
        /// Selects everything on the current layer and zooms to its bounds. Unlike
        /// ZoomOnHighlighted, it leaves the selection in place and parses the corners with
        /// Double.Parse.
        /// </summary>
        public void ZoomOnCurrentLayer()
        {
            Selection.SelectLayer(CAMObject, Layer.GetCurrent(CAMObject), "New");
            if (Selection.HasSomethingSelected(CAMObject))
            {
                Selection.SelectionProperties properties = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
                Display.ZoomOnRegion(CAMObject, Double.Parse(properties.X1), Double.Parse(properties.Y1), Double.Parse(properties.X2), Double.Parse(properties.Y2), CurrentModel.Units);
            }
        }

        /// <summary>
        /// Zooms to a square 1 cm wide, converted into model units and centred on the given point.
        /// </summary>
        private void ZoomOnComponentWithDefaultRegion(double centerX, double centerY)
        {
            // This is half the side of the square. Example in millimetres: 10 / 2 = 5, so the
            // centre (20, 30) gives the corners (15, 35) and (25, 25). The first corner has the
            // larger Y.
            double pcbWDefaultRegion = Utility.MeasurementUnit_ConvertValue(1.0, "cm", CurrentModel.Units) / 2.0;

            double x1 = centerX - pcbWDefaultRegion;
            double y1 = centerY + pcbWDefaultRegion;

            double x2 = centerX + pcbWDefaultRegion;
            double y2 = centerY - pcbWDefaultRegion;

            Display.ZoomOnRegion(CAMObject, x1, y1, x2, y2, CurrentModel.Units);
        }

        /// <summary>
        /// Makes layerNumber the current layer just long enough for ZoomOnCurrentLayer to select
        /// and zoom on it, then restores the previous current layer. The selection made during the
        /// zoom is not cleared.
        /// </summary>
        public void ZoomActiveElementOfLayer(int layerNumber)
        {
            /* Guarda el estado inicial */
            int curLayer = Layer.GetCurrent(CAMObject);
            /* Establece la capa que se va a analizar */
            Layer.SetCurrent(CAMObject, layerNumber);
            /* Selecciona todo el PCB */
            ZoomOnCurrentLayer();
            /* Restaura el estado inicial */
            Layer.SetCurrent(CAMObject, curLayer);
        }

        /// <summary>
        /// Maps PnpElement.ISide to a side: 1 gives Top, -1 gives Bottom, and any other value gives
        /// Empty.
        /// </summary>
        public Side GetComponentLayerSide(SmartComponent component)
        {
            Side side = Side.Empty;

            if (component.PnpElement.ISide == 1)
            {
                side = Side.Top;
            }
            else if (component.PnpElement.ISide == -1)
            {
                side = Side.Bottom;
            }
            return side;
        }

        /// <summary>
        /// Combines the sides of several components. An empty list gives Empty. Components that all
        /// share one side give that side. Mixed sides give Both, and once the result is Both it
        /// stays Both.
        /// </summary>
        public Side GetComponentListLayerSide(List<SmartComponent> component)
        {
            Side side = Side.Empty;
            foreach (var comp in component)
            {
                // A component whose side is Empty does not fix the result while the result is
                // still Empty, so [Empty, Bottom] gives Bottom. [Top, Empty] gives Both, because
                // Empty differs from Top.
                if (side == Side.Empty)
                {
                    side = GetComponentLayerSide(comp);
                }
                else if (side != GetComponentLayerSide(comp))
                {
                    side = Side.Both;
                }
            }
            return side;
        }

        /// <summary>
        /// Tries the conversion up to three times. After the first failure it runs
        /// TransformPolygonsToPADs and retries; after the second it runs
        /// TransformPolygonsToPADsManually and retries. The result of the last attempt is returned.
        /// </summary>
        private bool ConvertOneFootprintToComponent(String refdes)
        {
            bool result = Tool.ConvertOneFootprintToComponent(CAMObject, refdes);

            if (!result)
            {
                TransformPolygonsToPADs();
                result = Tool.ConvertOneFootprintToComponent(CAMObject, refdes);
            }

            if (!result)
            {
                TransformPolygonsToPADsManually();
                result = Tool.ConvertOneFootprintToComponent(CAMObject, refdes);
            }

            return result;
        }

        /// <summary>
        /// ClearPCBSelection runs first, so the highlighted layers are deleted before
        /// ShowLayersBySide builds its list of visible layers.
        /// </summary>
        public void DisplayLayersOnPCBSideChange(Side side)
        {
            ClearPCBSelection();
            ShowLayersBySide(side);
        }

        /// <summary>
        /// Sets visibility layer by layer and does not hide any layer it does not name, unlike
        /// ShowLayersBySide, which replaces the whole visible set.
        /// </summary>
        public void ApplyLayerVisibilityBySide(Side visibleSide)
        { 
            // This reduces to visibleSide != Bottom. Top, Both, Empty, Mask and any other value
            // all show the top layers, and the next line likewise reduces to visibleSide != Top.
            bool topIsVisible = visibleSide == Side.Top || (visibleSide != Side.Top && visibleSide != Side.Bottom);
            bool bottomIsVisible = visibleSide == Side.Bottom || (visibleSide != Side.Top && visibleSide != Side.Bottom);
            // Layers flagged true in the tables below are shown only in the colour view.
            bool showColor = ViewMode == "COLOR";

            // Each entry pairs a layer number with a flag. Copper and silkscreen are flagged
            // false; solder mask, solder paste and stencil are flagged true.
            Tuple<int, bool>[] topLayersToControl = new[]
            {
                Tuple.Create(CurrentModel.LayerNumbers.TopCopperPaste, false),
                Tuple.Create(CurrentModel.LayerNumbers.TopSilkScreen, false),
                Tuple.Create(CurrentModel.LayerNumbers.TopSolderMask, true),
                Tuple.Create(CurrentModel.LayerNumbers.TopSolderPaste, true),
                Tuple.Create(CurrentModel.LayerNumbers.TopStencil, true)
            };

            Tuple<int, bool>[] bottomLayersToControl = new[]
            {
                Tuple.Create(CurrentModel.LayerNumbers.BottomCopperPaste, false),
                Tuple.Create(CurrentModel.LayerNumbers.BottomSilkScreen, false),
                Tuple.Create(CurrentModel.LayerNumbers.BottomSolderMask, true),
                Tuple.Create(CurrentModel.LayerNumbers.BottomSolderPaste, true),
                Tuple.Create(CurrentModel.LayerNumbers.BottomStencil, true)
            };

            // A layer's visibility is isVisible && (!flag || showColor). Example in DARK mode with
            // side Top: TopSolderMask gives true && (false || false) = false, and TopSilkScreen
            // gives true.
            Action<Tuple<int, bool>[], bool> setVisibilityOnLayers = (layers, isVisible) =>
            {
                foreach (var item in layers)
                {
                    int layerNumber = item.Item1;
                    var isSolderMask = item.Item2;
                    if (layerNumber > 0)
                    {
                        Layer.SetVisibility(CAMObject, layerNumber, isVisible && (!isSolderMask || showColor));
                    }
                }
            };

            setVisibilityOnLayers(topLayersToControl, topIsVisible);
            setVisibilityOnLayers(bottomLayersToControl, bottomIsVisible);

            // These overlay layers are turned on whatever the side or view mode.
            int[] alwaysVisibleLayers = new[]
           {
               CurrentModel.LayerNumbers.TopVisible,
               CurrentModel.LayerNumbers.TopHighlight,
               CurrentModel.LayerNumbers.BottomVisible,
               CurrentModel.LayerNumbers.BottomHighlight,
               CurrentModel.LayerNumbers.ViewDescriptionBg,
               CurrentModel.LayerNumbers.ViewDescriptionText
            };

            foreach (int layerNumber in alwaysVisibleLayers)
            {
                if (layerNumber > 0)
                {
                    Layer.SetVisibility(CAMObject, layerNumber, true);
                }
            }
        }

        /// <summary>
        /// Builds the complete list of layers to show and passes it to MakeOnlyVisible, so every
        /// layer not listed is hidden, including mask, paste and stencil layers. Top shows the
        /// border, the top copper and silkscreen, and the overlay layers; Bottom does the same for
        /// the bottom; Both, Mask and Empty show both sides.
        /// </summary>
        public void ShowLayersBySide(Side side)
        {
            // The capacity is only a starting size; up to eleven numbers can be added.
            List<string> visibleLayers = new List<string>(9);

            int layerNumber = CurrentModel.LayerNumbers.BorderOutline;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            if (side == Side.Top || side == Side.Both || side == Side.Mask || side == Side.Empty)
            {
                layerNumber = CurrentModel.LayerNumbers.TopCopperPaste;
                if (layerNumber > 0)
                {
                    visibleLayers.Add(layerNumber.ToString());
                }

                layerNumber = CurrentModel.LayerNumbers.TopSilkScreen;
                if (layerNumber > 0)
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
            }

            if (side == Side.Bottom || side == Side.Both || side == Side.Mask || side == Side.Empty)
            {
                layerNumber = CurrentModel.LayerNumbers.BottomCopperPaste;
                if (layerNumber > 0)
                {
                    visibleLayers.Add(layerNumber.ToString());
                }

                layerNumber = CurrentModel.LayerNumbers.BottomSilkScreen;
                if (layerNumber > 0)
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
            }

            layerNumber = CurrentModel.LayerNumbers.TopVisible;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.TopHighlight;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.BottomVisible;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.BottomHighlight;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.ViewDescriptionBg;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.ViewDescriptionText;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            // The numbers are joined with "," and no space, whereas GetVisibleLayers uses ", ".
            Layer.MakeOnlyVisible(CAMObject, String.Join(",", visibleLayers));
        }
        /// <summary>
        /// Switches to the dark view only when the mode is not already "DARK", then applies the
        /// side filter. ShowLayersBySide keeps the dark colours.
        /// </summary>
        public void ShowLayersBySideInDarkMode(Side side)
        {
            if (ViewMode != "DARK")
            {
                SwitchLayers2DarkMode();
            }
            ShowLayersBySide(side);
        }
        /// <summary>
        /// Clears the model's OriginalLayerList and refills it with the colour, name, type name and
        /// visibility of layers 1 to last_layer_number - 1. Example: if the next available number
        /// is 12, last_layer_number is 11 and layers 1 to 10 are recorded.
        /// </summary>
        public void SaveOriginalLayerState()
        {
            /* Obtiene informacion del total de capas del archivo */
            int last_layer_number = GetNextAvailableLayerNumber() - 1;

            /* Guarda estado de las capas */
            GetCurrentModel().OriginalLayerList.Clear();
            /* Guarda solo las capas del archivo */
            for (int i = 1; i < last_layer_number; i++)
            {
                // Each entry keeps its layer number. SwitchLayers2ColorMode does not use this
                // number; it applies the entries by their position in the list.
                LayerStruct layerElem = new LayerStruct
                {
                    Number = i,
                    Color = Layer.GetColor(CAMObject, i),
                    Name = Layer.GetName(CAMObject, i),
                    TypeName = Layer.GetTypeName(CAMObject, i),
                    Visibility = Layer.IsVisible(CAMObject, i)
                };
                GetCurrentModel().OriginalLayerList.Add(layerElem);
            }
        }

        /// <summary>
        /// Records the same attributes over the same layer range as SaveOriginalLayerState, but
        /// into a fresh CurrentWorkingArea.LayerList.
        /// </summary>
        public void SaveCurrentLayerState()
        {
            /* Obtiene informacion del total de capas del archivo */
            int last_layer_number = GetNextAvailableLayerNumber() - 1;

            /* Guarda estado de las capas */
            CurrentWorkingArea.LayerList = new List<LayerStruct>();
            /* Guarda solo las capas del archivo */
            for (int i = 1; i < last_layer_number; i++)
            {
                LayerStruct layerElem = new LayerStruct
                {
                    Number = i,
                    Color = Layer.GetColor(CAMObject, i),
                    Name = Layer.GetName(CAMObject, i),
                    TypeName = Layer.GetTypeName(CAMObject, i),
                    Visibility = Layer.IsVisible(CAMObject, i)
                };
                // The list was replaced just above, so this adds to an empty list rather than to
                // the previous contents.
                AddLayerList(layerElem);
            }
        }

        /// <summary>
        /// Writes the colour, name, type name and visibility of each saved entry back to the layer
        /// with that entry's number. Layers not in was.LayerList are left untouched.
        /// </summary>
        public void RestoreSavedLayerState(WorkingAreaState was)
        {
            /* Restaura el estado de las capas */
            foreach (LayerStruct layer in was.LayerList)
            {
                Layer.SetColor(CAMObject, layer.Number, layer.Color);
                Layer.SetName(CAMObject, layer.Number, layer.Name);
                Layer.SetTypeName(CAMObject, layer.Number, layer.TypeName);
                Layer.SetVisibility(CAMObject, layer.Number, layer.Visibility);
            }
        }
        /// <summary>
        /// Puts back the colours from OriginalLayerList and makes visible exactly the layers that
        /// were recorded as visible. It then forces four overlay layers on. When the list is empty,
        /// only ViewMode changes.
        /// </summary>
        public void SwitchLayers2ColorMode()
        {
            List<string> visibleLayers = new List<string>();

            if (CurrentModel.OriginalLayerList.Count > 0)
            {
                // Applies the entries by position: the entry at index i - 1 goes to layer i, so
                // index 0 goes to layer 1.
                for (int i = 1; i <= CurrentModel.OriginalLayerList.Count; i++)
                {
                    LayerStruct layer = CurrentModel.OriginalLayerList[i - 1];
                    Layer.SetColor(CAMObject, i, layer.Color);
                    if (layer.Visibility)
                    {
                        visibleLayers.Add(i.ToString());
                    }
                }
                Layer.MakeOnlyVisible(CAMObject, String.Join(",", visibleLayers));
                // These four are shown whatever their recorded visibility was.
                Layer.SetVisibility(CAMObject, GetTopVisibleLayerNumber(), true);
                Layer.SetVisibility(CAMObject, GetBottomVisibleLayerNumber(), true);
                Layer.SetVisibility(CAMObject, GetViewDescriptionBgLayerNumber(), true);
                Layer.SetVisibility(CAMObject, GetViewDescriptionTextLayerNumber(), true);
            }
            ViewMode = "COLOR";
        }

        /// <summary>
        /// For each role layer that exists, it sets a fixed colour and keeps the layer in the
        /// visible list only if it is visible now. MakeOnlyVisible then hides everything else. It
        /// returns at once when the mode is already "DARK", so colours and visibility are not
        /// applied twice.
        /// </summary>
        public void SwitchLayers2DarkMode()
        {
            if (ViewMode == "DARK")
                return;

            List<string> visibleLayers = new List<string>(9);

            int layerNumber = 0;

            layerNumber = CurrentModel.LayerNumbers.TopVisible;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                // Layers of the same role share one colour in dark view.
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.LightGreen);
            }

            layerNumber = CurrentModel.LayerNumbers.BottomVisible;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.LightGreen);
            }

            // Highlight layers, on both sides, are drawn in yellow.
            layerNumber = CurrentModel.LayerNumbers.TopHighlight;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.Yellow);
            }

            layerNumber = CurrentModel.LayerNumbers.BottomHighlight;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.Yellow);
            }

            // Copper layers are dark grey; the silkscreen and border layers below are light grey.
            layerNumber = CurrentModel.LayerNumbers.TopCopperPaste;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.DarkGray);
            }

            layerNumber = CurrentModel.LayerNumbers.BottomCopperPaste;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.DarkGray);
            }

            layerNumber = CurrentModel.LayerNumbers.TopSilkScreen;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.LightGray);
            }

            layerNumber = CurrentModel.LayerNumbers.BottomSilkScreen;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.LightGray);
            }

            layerNumber = CurrentModel.LayerNumbers.BorderOutline;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.LightGray);
            }

            // The view-description background is dark red and its text is yellow.
            layerNumber = CurrentModel.LayerNumbers.ViewDescriptionBg;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.DarkRed);
            }

            layerNumber = CurrentModel.LayerNumbers.ViewDescriptionText;
            if (layerNumber > 0)
            {
                if (Layer.IsVisible(CAMObject, layerNumber))
                {
                    visibleLayers.Add(layerNumber.ToString());
                }
                Layer.SetColor(CAMObject, layerNumber, (int)Layer.Color.Yellow);
            }

            // Every layer not gathered above is hidden, including any layer that has no role in
            // LayerNumbers.
            Layer.MakeOnlyVisible(CAMObject, String.Join(",", visibleLayers));
            ViewMode = "DARK";
        }

        /// <summary>
        /// Only the three listed events change anything; every other PCBEvent value is ignored.
        /// </summary>
        public void PrepareLayersForEvent(PCBEvent pcbEvent)
        {
            switch (pcbEvent)
            {
                case PCBEvent.SELECTION_FAIL_NAME:
                case PCBEvent.CHANGE_POSITION_FILE:
                case PCBEvent.SELECTION_CUSTOM_N_TERMINAL:
                    PrepareToSelectionEvent();
                    break;
            }
        }

        /// <summary>
        /// Cuando cambia la selección del refdes, se borra toda la información previamente marcada de la selección previa
        /// Por tal razón es necesario dejar por completo visibles todas las capas necesarias para ubicar en el pcb y en los
        /// refdes - 6.6
        /// </summary>
        private void PrepareToSelectionEvent()
        {
            // Shows every existing role layer on both sides, whatever their visibility was before.
            // Colours and ViewMode are left unchanged.
            List<string> visibleLayers = new List<string>(9);
            int layerNumber = 0;

            layerNumber = CurrentModel.LayerNumbers.TopVisible;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.BottomVisible;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.TopHighlight;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.BottomHighlight;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.TopCopperPaste;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.BottomCopperPaste;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.TopSilkScreen;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.BottomSilkScreen;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.BorderOutline;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.ViewDescriptionBg;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            layerNumber = CurrentModel.LayerNumbers.ViewDescriptionText;
            if (layerNumber > 0)
            {
                visibleLayers.Add(layerNumber.ToString());
            }

            Layer.MakeOnlyVisible(CAMObject, String.Join(",", visibleLayers));
        }

        /// <summary>
        /// Deletes the top and bottom highlighted layers as whole layers, not just their content,
        /// and then clears the selection. A number that is not positive means that layer is absent,
        /// and it is skipped.
        /// </summary>
        public void ClearPCBSelection()
        {
            /* Borra la información marcada previamente */
            int layerTopNumber = GetTopHighlightedLayerNumber();
            int layerBottomNumber = GetBottomHighlightedLayerNumber();
            /* Elimina todos los pads marcados */
            if (layerTopNumber > 0)
            {
                Layer.Delete(CAMObject, layerTopNumber, false);
            }

            if (layerBottomNumber > 0)
            {
                Layer.Delete(CAMObject, layerBottomNumber, false);
            }

            Selection.Clear(CAMObject);
        }

        /// <summary>
        /// </summary>
        /// <returns>retorna las capas que se encuentran visibles</returns>
        public string GetVisibleLayers()
        {
            /* Prepara la lista de capas que son visibles */
            string visibleLayers = "";
            // Scans layers 1 to last_layer_number inclusive. The upper limit is raised to the
            // bottom highlighted layer + 1 when that layer lies beyond it. Example: next available
            // 10 and bottom highlighted 12 give a scan of layers 1 to 13.
            int last_layer_number = GetNextAvailableLayerNumber() - 1;
            int bottomLayerHighlighted = GetBottomHighlightedLayerNumber();
            if (bottomLayerHighlighted > last_layer_number)
            {
                last_layer_number = bottomLayerHighlighted + 1;
            }

            for (int i = 1; i <= last_layer_number; i++)
            {
                if (Layer.IsVisible(CAMObject, i))
                {
                    if (visibleLayers.Length == 0)
                    {
                        visibleLayers = i.ToString();
                    }
                    else
                    {
                        visibleLayers = visibleLayers + ", " + i.ToString();
                    }
                }
            }
            // The result has the form "1, 3, 7", or is an empty string when no scanned layer is
            // visible.
            return visibleLayers;
        }
        /// <summary>
        /// Collects every component whose BomElement.Internal_PN equals mpn exactly, then reverts
        /// them all together.
        /// </summary>
        public void ForgetComponentFootprintByMPN(string mpn)
        {
            List<SmartComponent> SmartComponents = new List<SmartComponent>(CurrentModel.SmartComponents.Values).Where(element => element.BomElement.Internal_PN == mpn).ToList();
            ForgetComponentFootprint(SmartComponents);
        }
        /// <summary>
        /// Reverts each component to a spot marker. For each one it deletes the converted component
        /// from the component layer and its marks from the visible layer, resets its list entries,
        /// draws a fresh spot on a new layer, copies the spot to every panel cell, replicates it to
        /// the visible and highlight layers, and transfers it to the component layer. It zooms
        /// once, after all components are done.
        /// </summary>
        public void ForgetComponentFootprint(List<SmartComponent> SmartComponents)
        {
            // The layer numbers are looked up once, before DeleteHighlightedElements and the loop,
            // and reused for every component.
            int tcl = GetTopComponentLayerNumber();
            int bcl = GetBottomComponentLayerNumber();
            int tvl = GetTopVisibleLayerNumber();
            int bvl = GetBottomVisibleLayerNumber();
            int tsl = GetTopHighlightedLayerNumber();
            int bsl = GetBottomHighlightedLayerNumber();
            DeleteHighlightedElements();
            /* Comienza el borrado / reetiquetado del estado del pcb con los elementos reconocidos */
            SmartComponents.ForEach(smartComponent =>
            {
                // Only ISide 1 selects the top layers; any other value, including -1 or 0, selects
                // the bottom ones.
                int layerSide = (smartComponent.PnpElement.ISide == 1) ? tcl : bcl;
                int layerVisibleSide = (smartComponent.PnpElement.ISide == 1) ? tvl : bvl;
                int layerHighlightSide = (smartComponent.PnpElement.ISide == 1) ? tsl : bsl;

                /* Establece que el item seleccionado no es un componente de la librería de CAM350. */
                smartComponent.IsCAMComponent = false;
                // The component is marked as not being a CAM component, and its pad list is
                // emptied.
                smartComponent.Pads.Clear();
                /* Coloca como current el layer del componente */
                Layer.SetVisibility(CAMObject, layerSide, true);
                // The layer is made current before SelectComponentsFromCurrentLayer runs; the
                // visible layer below is handled the same way.
                Layer.SetCurrent(CAMObject, layerSide);
                /* Raliza la operación de selección del componente dentro de la capa. 
                 * Seguidamente elimina el componente converito.
                 * Es decir, el componente vuelve a quedar como footprint el oen el editor de dda. */
                SelectComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent }, false);
                Selection.DeleteSelected(CAMObject);

                /* Borra los componentes del formato de spot ubicados dentro de las capas visibles top o bottom. */
                Layer.SetVisibility(CAMObject, layerVisibleSide, true);
                Layer.SetCurrent(CAMObject, layerVisibleSide);
                SelectComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent }, false);
                Selection.DeleteSelected(CAMObject);

                /* Borra el estado del refdes PCBDataItem */
                CurrentWorkingArea.ListComponents.Where(x => x.ReferenceDesignator == smartComponent.ReferenceDesignator).ToList().ForEach(x =>
                {
                    // Every list entry with this reference designator is reset, not just the first
                    // one.
                    x.Identified = "Not Identified";
                    x.CAMRefDes = "";
                });

                /* Coloca al elemento el formato de spot para el estado inicial */
                int new_layer = GetNextAvailableLayerNumber();
                // Each component gets its own new layer for the spot, so the "New" selection below
                // picks up only this component's spot and its copies.
                Layer.SetVisibility(CAMObject, new_layer, true);
                Layer.SetCurrent(CAMObject, new_layer);
                // The spot is placed at the component's first location, at the height used for
                // undiscovered spots.
                AddCustomComponentSpot(smartComponent.FirstLocation.D_LocationX, smartComponent.FirstLocation.D_LocationY, smartComponent.ReferenceDesignator, new_layer, CurrentModel.UNDISCOVERED_SPOT_HEIGHT);

                SelectSpotsFromCurrentLayer(new List<SmartComponent> { smartComponent }, true);

                if (CurrentModel.Panelized)
                {
                    // Each cell of the Rows × Cols grid except (0, 0) gets a copy, offset by
                    // OffsetX·j and OffsetY·i. Example: 2 rows, 3 columns, OffsetX 50 and OffsetY
                    // 40 give five copies, at (50,0), (100,0), (0,40), (50,40) and (100,40).
                    for (int i = 0; i < CurrentModel.Rows; i++)
                    {
                        for (int j = 0; j < CurrentModel.Cols; j++)
                        {
                            if (!(i == 0 && j == 0))
                            {
                                /* Replica los estados de los spot seleccionados previamente en las diferentes celdas */
                                Tool.CopySelected(CAMObject, CurrentModel.OffsetX * j, CurrentModel.OffsetY * i, CurrentModel.Units);
                            }
                        }
                    }
                }

                /* Realiza la réplica visual dentro de las capas visibles del top y bottom para el estado inicial */
                Selection.SelectLayer(CAMObject, new_layer, "New");
                // The spots are replicated to the visible and highlight layers first, and only
                // then transferred to the component layer.
                Tool.ReplicateSelected(CAMObject, layerVisibleSide);
                Tool.ReplicateSelected(CAMObject, layerHighlightSide);

                /* Regresa a su estado cuando el elemento seleccionado aún no había sido reconocido */
                Tool.TransferSelected(CAMObject, layerSide);
                /* Realiza el borrado de los elementos del formato de spot a los iniciales */
                /* Borra los spot de las capas temporales */
                Selection.Clear(CAMObject);
                // The temporary spot layer and the component layer are hidden again once the spot
                // is in place.
                Layer.SetVisibility(CAMObject, new_layer, false);
                Layer.SetVisibility(CAMObject, layerSide, false);
            });

            // Runs once, after every component has been reverted.
            AdjustZoomToSingleSelectedComponent(true, false);
        }

        /// <summary>
        /// Draws a spot pad with a reference-designator label below it on destinationLayer. When
        /// replicationLayer is positive, the pad and the label are also replicated to that layer.
        /// The current layer and the view centre are saved at the start and put back at the end.
        /// </summary>
        public void AddCustomComponentSpot(double x, double y, string refdes, int destinationLayer, double spotHeight, int replicationLayer = 0)
        {
            int curLayer = Layer.GetCurrent(CAMObject);
            Layer.SetCurrent(CAMObject, destinationLayer);
            Layer.SetVisibility(CAMObject, destinationLayer, true);

            // The view centre is saved here so it can be restored after the insertions.
            string[] curCenter = Display.GetViewCenter(CAMObject, CurrentModel.Units);

            // The pad is inserted half the spot height above (x, y).
            Tool.InsertPad(CAMObject, UNDISCOVERED_SPOT_DCODE, x, y, 0.0, spotHeight / 2.0, CurrentModel.Units);
            if (replicationLayer > 0)
            {
                // The pad is picked at its centre, (x, y + height/2), to select it
                // for replication.
                Selection.SelectClosest(CAMObject, "New", x, y + spotHeight / 2.0, false, false, CurrentModel.Units);
                Tool.ReplicateSelected(CAMObject, replicationLayer);
            }

            // The label height is converted from model units to the display's units before
            // insertion.
            Tool.InsertText(CAMObject, refdes, 10, Utility.MeasurementUnit_ConvertValue(TextHeight, CurrentModel.Units, Display.Units(CAMObject)), false);
            // The selection's bounds are taken as the bounds of the text that was just inserted.
            Selection.SelectionProperties spotText = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
            /* Obtiene la posición del texto */
            double spotTextX_1 = Utility.ConvertString2Double(spotText.X1);
            double spotTextY_1 = Utility.ConvertString2Double(spotText.Y1);
            double spotTextX_2 = Utility.ConvertString2Double(spotText.X2);
            double spotTextY_2 = Utility.ConvertString2Double(spotText.Y2);
            /* Obtiene el punto medio */
            double spotTextX_mid = spotTextX_2 + (spotTextX_1 - spotTextX_2) * 0.5;
            // Each midpoint equals (X1 + X2) / 2. The label is then moved so its centre lands
            // TextHeight below (x, y). Example: x=10, y=20, midpoint (4, 5), TextHeight 1 gives a
            // move of (6, 14), which puts the centre at (10, 19).
            double spotTextY_mid = spotTextY_2 + (spotTextY_1 - spotTextY_2) * 0.5;
            /* Mueve el texto al punto debajo del circulo */
            Tool.MoveSelected(CAMObject, x - spotTextX_mid, y - spotTextY_mid - TextHeight, CurrentModel.Units);

            // The label is replicated only after it has been moved, so the copy sits in the moved
            // position.
            if (replicationLayer > 0)
            {
                Tool.ReplicateSelected(CAMObject, replicationLayer);
            }

            // Restores the view centre saved earlier, so the insertions leave the view where it
            // was.
            Display.SetViewCenter(CAMObject, curCenter[0], curCenter[1], CurrentModel.Units);

            Selection.Clear(CAMObject);
            Layer.SetCurrent(CAMObject, curLayer);
        }
        /// <summary>
        /// This function is used for adding or changing the polarity symbol at each Spot and also registering this symbol 
        /// as a Component in the PCB, because this kind of items are unknown by CAM350. 
        /// First of all it is necessary to know the reference designator of the Component. Then, the Components are not able to 
        /// transform into Components if they already are, for this reason is important to know what kind of Components 
        /// are supported by CAM350, case at which Footprints will be transformed. The second step is to add a 
        /// polarity symbol at the end of the selection, and then convert the Footprint (including the polarity symbol) into 
        /// Component. At this instance, the component has been changed or added in the PCB Editor, but it is necessary to reset 
        /// the DDT. In conclusion the actions over the information - previous selection, data structures, and layers - are 
        /// necessary to do.
        /// </summary>
        public bool SetComponentPolarity(String refdes, String cursorPosition)
        {
            /* Valores que se utilizarán para reubicar el refdes */
            double centerX = 0.0;
            // Works only when something is already selected; it returns false otherwise and
            // returns true once the conversion path has finished.
            double centerY = 0.0;

            // The layer one number above this one is used as the layer where the conversion to a
            // component happens.
            int highlightedPadLayer = GetHighlightedPadLayerNumber();

            if (Selection.HasSomethingSelected(CAMObject))
            {
                Selection.SelectionProperties properties = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
                SmartComponent theComponent = CurrentModel.SmartComponents[refdes];

                // The list includes theComponent itself, since it matches its own Internal_PN.
                List<SmartComponent> componentsWithSameIPN = CurrentModel.SmartComponents.Where(c => c.Value.BomElement.Internal_PN == theComponent.BomElement.Internal_PN).Select(c => c.Value).ToList();
                if (componentsWithSameIPN.Count > 0)
                {
                    // The centre is read now, because ForgetComponentFootprint clears the
                    // selection.
                    centerX = Utility.ConvertString2Double(properties.CenterX);
                    centerY = Utility.ConvertString2Double(properties.CenterY);

                    // Every part sharing the internal part number is reverted to a spot, and then
                    // packages left unused are removed.
                    ForgetComponentFootprint(componentsWithSameIPN);
                    Tool.RemoveUnusedPackages(CAMObject);

                    /* La capa con el refdes en formato spot */
                    Selection.SelectLayer(CAMObject, highlightedPadLayer, "New");

                    /* Se define el layer de top con el shape que se va a convertir a componente */
                    Layer.SetCurrent(CAMObject, highlightedPadLayer + 1);
                    // The layer above the highlighted pad layer is made current and visible before
                    // ConvertPad2Component runs.
                    Layer.SetVisibility(CAMObject, highlightedPadLayer + 1, true);

                    /* Realiza la conversión del refdes seleccionado en componente manteniendo el tamaño y especificaciones del anterior */
                    ConvertPad2Component(theComponent, centerX, centerY, true, true);


                    /* Restaura el estado de los componentes */
                    ClearHighlightedComponents();
                    // The highlighted list is rebuilt from every same-part component. First throws
                    // when a component has no matching entry in ListComponents.
                    componentsWithSameIPN.ForEach(smartComponentIt =>
                    {
                        AddHighlightedComponent(CurrentWorkingArea.ListComponents.First(lc => lc.ReferenceDesignator == smartComponentIt.ReferenceDesignator));
                    });

                    // One match gets the single-component highlight; several matches get the
                    // multiple-component highlight.
                    if (componentsWithSameIPN.Count == 1)
                    {
                        SingleHighlightedComponent(theComponent, null);
                    }
                    else
                    {
                        SetMultipleHighlightedComponent(componentsWithSameIPN);
                    }

                    /* Carga el area de la libreria */
                    ZoomOnComponent(theComponent);

                    /* Elimina la capa selecionada y copia la pad en formato spot */
                    Layer.Delete(CAMObject, highlightedPadLayer, true);

                    Layer.SetColor(CAMObject, highlightedPadLayer, Layer.GetColor(CAMObject, highlightedPadLayer));
                    Layer.SetVisibility(CAMObject, highlightedPadLayer, false);
                    // The selected-component layers are looked up by name and made visible.
                    Layer.SetVisibility(CAMObject, Layer.GetLayerNumberByName(CAMObject, "TopSelectedComponents"), true);
                    Layer.SetVisibility(CAMObject, Layer.GetLayerNumberByName(CAMObject, "BottomSelectedComponents"), true);

                    return true;
                }
            }
            return false;
        }
    }
}
