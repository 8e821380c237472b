/*
 * Builds per-component pad data in the CAM session and draws component highlights from it. Pads
 * are learned in two ways. AddPads2SmartComponent copies the selected pads to a scratch layer and
 * takes them nearest-first. ConvertSimilarPartNumber rotates one component's pad shape onto other
 * placements of the same part, and uses GetNextAvailableLayerNumber and
 * SelectAndIsolatePadComponents for its scratch layer. Highlighting copies component, pad or spot
 * elements from a side's layers into that side's highlight layer, and
 * HighlightMultipleComponentsTrigger picks a full redraw or an incremental update by comparing the
 * request with PCBHightlightedRefDes. The CAM current layer, layer visibility and selection are
 * shared state that nearly every method changes.
 */
using CAMIntegration;
using TELLERAFileSystem;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;

namespace TELLERAConnectorLibrary
{
    /// Esta clase contiene todos los métodos que ejecutan instrucciones en el TELLERA CAM  y en el sistema de archivos
    /// de la clase SmartTest.exe
    public partial class TELLERAConnector
    {

        #region COMPONENTES

        /// Este método añade nuevos pads al objeto smartComponent al examinar las trazas y pads del array de locations, pero la obtención
        /// de las trazas se hace en una capa en la que esos pads están aislados, en la capa tmpLayer
        /// <param name="smartComponent">Objeto SmartComponent que contiene los datos relativos a dicho componente</param>
        /// <param name="tmpLayer">Número de la capa donde se aislan los pads</param>
        public void AddPads2SmartComponent(SmartComponent smartComponent, int tmpLayer, int sourceLayer)
        {
            // Copies whatever is currently selected onto tmpLayer, so the caller must select the
            // component's pads first; the loop below deletes from this copy.
            CAMIntegration.Tool.ReplicateSelected(CAMObject, tmpLayer);

            CAMIntegration.Layer.SetCurrent(CAMObject, tmpLayer);
            CAMIntegration.Layer.SetVisibility(CAMObject, tmpLayer, true);

            // Selecting the whole scratch layer doubles as the emptiness test: when the copy holds
            // nothing, the component keeps its previous Pads and Conflict values.
            CAMIntegration.Selection.SelectLayer(CAMObject, tmpLayer, "New");
            if (CAMIntegration.Selection.HasSomethingSelected(CAMObject))
            {
                // Pads is rebuilt as one pad list per placement, with index i matching
                // Locations[i].
                smartComponent.Conflict = false;
                smartComponent.Pads.Clear();

                // Each pass selects the nearest remaining element, reads it and deletes it, then
                // re-selects the layer; the loop ends once that re-selection finds nothing left on
                // tmpLayer.
                while (CAMIntegration.Selection.HasSomethingSelected(CAMObject))
                {
                    // The probe point is the first placement's location shifted by 1 mm in X and
                    // Y, converted to display units. Because the probe stays fixed while elements
                    // are removed, pads come out in order of distance from it.
                    CAMIntegration.Selection.SelectClosest(CAMObject, "New", smartComponent.FirstLocation.D_LocationX + Utility.MeasurementUnit_ConvertValue(1, "mm", CAMIntegration.Display.Units(CAMObject)), smartComponent.FirstLocation.D_LocationY + Utility.MeasurementUnit_ConvertValue(1, "mm", CAMIntegration.Display.Units(CAMObject)), false, false, CurrentModel.Units); //Selecciona el pad mas cercano
                    CAMIntegration.Selection.SelectionProperties data = CAMIntegration.Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
                    // Pad position relative to the first placement. Example: a first location of
                    // (10, 5) and a pad centre of (12, 5.5) give the offset (2, 0.5), which is
                    // then added to every placement's location.
                    double dCenterX = Utility.ConvertString2Double(data.CenterX) - smartComponent.FirstLocation.D_LocationX;
                    double dCenterY = Utility.ConvertString2Double(data.CenterY) - smartComponent.FirstLocation.D_LocationY;

                    for (int i = 0; i < smartComponent.Locations.Count; i++)
                    {
                        // One list per location, made on the first pad's pass.
                        if (smartComponent.Pads.Count <= i)
                            smartComponent.Pads.Add(new List<PCBElement>());

                        // Skips the pad when AllPads already holds one on sourceLayer with the
                        // same centre text. The match compares ToString output, so values that
                        // format differently count as different pads. Example: placement i at (30,
                        // 20) with offset (2, 0.5) checks for "32" and "20.5".
                        if (smartComponent.AllPads.Where(c => ((smartComponent.Locations[i].D_LocationX + dCenterX).ToString() == c.centerX) && ((smartComponent.Locations[i].D_LocationY + dCenterY).ToString() == c.centerY) && sourceLayer == c.layer).Count() == 0)
                        {
                            // The centre is stored as text in the current culture. Width and
                            // length are X1 − X2 and Y1 − Y2 of the extracted selection
                            // properties, parsed from text.
                            smartComponent.Pads[i].Add(new PCBElement
                            {
                                refDes = smartComponent.ReferenceDesignator,
                                centerX = (smartComponent.Locations[i].D_LocationX + dCenterX).ToString(),
                                centerY = (smartComponent.Locations[i].D_LocationY + dCenterY).ToString(),
                                layer = sourceLayer,
                                dCode = data.DCode,
                                d_width = Utility.ConvertString2Double(data.X1) - Utility.ConvertString2Double(data.X2),
                                d_lenght = Utility.ConvertString2Double(data.Y1) - Utility.ConvertString2Double(data.Y2),
                            });
                        }


                    }

                    CAMIntegration.Selection.DeleteSelected(CAMObject); //Borra los pads para que seleccione el próximo pad mas cercano
                    CAMIntegration.Selection.SelectLayer(CAMObject, tmpLayer, "New");

                }

                // Drops the emptied scratch layer and hides it; this happens only on the path
                // where the layer held something.
                CAMIntegration.Layer.Delete(CAMObject, tmpLayer, true);
                CAMIntegration.Layer.SetVisibility(CAMObject, tmpLayer, false);

                // Through-hole parts also have their pads located on the opposite side's pad
                // layer; ISide * -1 turns 1 into −1 and back.
                if (smartComponent.BomElement.SolderingTech == "THT" && smartComponent.Pads.Count > 0)
                {
                    int tmpPadLayer = this.GetPadComponentLayer(smartComponent.PnpElement.ISide * -1); //Si es tht, se seleccionan los pads restantes para sacarles los coordenadas 

                    // A non-positive layer number skips the opposite-side step.
                    if (tmpPadLayer > 0)
                    {
                        bool origLayerVisibility = CAMIntegration.Layer.IsVisible(CAMObject, tmpPadLayer);


                        // Only the first placement's pads are used as probe points. Each
                        // VM_SelectOnXY call adds to the selection, so the selection grows with
                        // every pad.
                        foreach (PCBElement pad in smartComponent.Pads.FirstOrDefault())
                        {
                            this.VM_SelectOnXY("Add", pad.d_centerX, pad.d_centerY, tmpPadLayer, 0);
                        }

                        // The X, Y and layer of each selected element are appended to
                        // CurrentModel.ExcludedThtPads.
                        foreach (PCBElementLocation location in CAMIntegration.Selection.GetXYDataOfSelectedElements(CAMObject, CurrentModel.Units).Select(t => new PCBElementLocation { X = t.Item1, Y = t.Item2, LayerNumber = t.Item3 }).ToList())
                        {
                            CurrentModel.ExcludedThtPads.Add(location);
                        }

                        // Hides the layer only if it was hidden when first read; a visible layer
                        // is left as it is.
                        if (origLayerVisibility == false) { CAMIntegration.Layer.SetVisibility(CAMObject, tmpPadLayer, false); }
                    }
                }
            }
        }   //AddPads2SmartComponent

        /// Este método busca un componente ya conocido con el mismo número de parte pero diferente orientación que el componente sin
        /// conocer que se está estudiando, y luego convierte los pads y las trazas del componente conocido a los valores del desconocido 
        /// <param name="smartComponent">Objeto SmartComponent que contiene los datos relativos al componente desconocido y que se va a convertir</param>
        /// <param name="xMark">Coordenada "x" de la marca del PCB (Puede ser 0)</param>
        /// <param name="yMark">Coordenada "y" de la marca del PCB (Puede ser 0)</param>
        public void ConvertSimilarPartNumber(SmartComponent smartComponent, double xMark, double yMark)
        {
            //Se convierten los pads colocándolo en posición cero y rotándolo el ángulo necesario
            double orientation = Utility.ConvertString2Double(smartComponent.PnpElement.Orientation);
            // Holds a normalised copy of this component's first-placement pads. Each pad is moved
            // so that FirstLocation becomes the origin, then rotated by minus the part
            // orientation. Centres are kept as text and read back through d_centerX and d_centerY.
            var pads = new List<PCBElement>();
            foreach (var pad in smartComponent.Pads.FirstOrDefault())
            {
                // Converts degrees to radians, negated to undo the orientation. Example:
                // orientation 90 and offset (2, 0) give an angle of −π/2, with cos 0 and sin −1,
                // so the normalised centre is (0, −2).
                double angle = (Math.PI * (orientation * -1)) / 180;
                double _refValueX = pad.d_centerX - smartComponent.FirstLocation.D_LocationX;
                double _refValueY = pad.d_centerY - smartComponent.FirstLocation.D_LocationY;
                var newPad = new PCBElement();
                newPad.refDes = pad.refDes;
                newPad.dCode = pad.dCode;
                newPad.type = pad.type;
                newPad.d_width = pad.d_width;
                newPad.d_lenght = pad.d_lenght;
                newPad.centerX = (Math.Cos(angle) * _refValueX - Math.Sin(angle) * _refValueY).ToString();
                newPad.centerY = (Math.Sin(angle) * _refValueX + Math.Cos(angle) * _refValueY).ToString();
                pads.Add(newPad);
            }

            //Se copian los pads y las trazas al desconocido

            foreach (var smartComp in CurrentModel.SmartComponents.Where(c => c.Value.IsCAMComponent && (c.Value.ReferenceDesignator != smartComponent.ReferenceDesignator) && c.Value.PnpElement.ManufacturerPartNo == smartComponent.PnpElement.ManufacturerPartNo && c.Value.PnpElement.Orientation != smartComponent.PnpElement.Orientation && smartComponent.PnpElement.ISide == c.Value.PnpElement.ISide && c.Value.Pads.FirstOrDefault()?.Count > 0).Select(c => c.Value).ToList())
            {
                // Each target is another CAM component with the same manufacturer part and side, a
                // different orientation text and a non-empty first pad list. Its existing pads are
                // discarded, and one empty list is created per location before the rotated pads
                // are added.
                smartComp.Pads.Clear();
                for (int i = 0; i < smartComp.Locations.Count; i++)
                {
                    smartComp.Pads.Add(new List<PCBElement>());
                }
                foreach (var pad in pads)
                {
                    // Rotates the normalised pad by the target's own orientation. Continuing the
                    // example, a target at orientation 0 keeps (0, −2), so a target placement at
                    // (40, 10) gets a pad at (40, 8).
                    double angle2 = (Math.PI * Utility.ConvertString2Double(smartComp.PnpElement.Orientation)) / 180;
                    double x = (Math.Cos(angle2) * pad.d_centerX - Math.Sin(angle2) * pad.d_centerY);
                    double y = (Math.Sin(angle2) * pad.d_centerX + Math.Cos(angle2) * pad.d_centerY);

                    for (int i = 0; i < smartComp.Locations.Count; i++)
                    {
                        smartComp.Pads[i].Add(new PCBElement
                        {
                            centerX = (smartComp.Locations[i].D_LocationX + x).ToString(),
                            centerY = (smartComp.Locations[i].D_LocationY + y).ToString(),
                            type = pad.type,
                            refDes = smartComp.ReferenceDesignator,
                            layer = smartComp.PnpElement.ISide == 1 ? GetTopSolderMaskLayer() : (smartComp.PnpElement.ISide == -1 ? GetBottomSolderMaskLayer() : 0),
                            dCode = pad.dCode
                        });
                    }


                }

                // Runs the same opposite-side through-hole pass as AddPads2SmartComponent, here
                // for each target using its rebuilt pads.
                if (smartComp.BomElement.SolderingTech == "THT")
                {
                    int tmpPadLayer = this.GetPadComponentLayer(smartComp.PnpElement.ISide * -1); //Si es tht, se seleccionan los pads restantes para sacarles los coordenadas 

                    if (tmpPadLayer > 0)
                    {
                        bool origLayerVisibility = CAMIntegration.Layer.IsVisible(CAMObject, tmpPadLayer);


                        foreach (PCBElement pad in smartComp.Pads.FirstOrDefault())
                        {
                            this.VM_SelectOnXY("Add", pad.d_centerX, pad.d_centerY, tmpPadLayer, 0);
                        }

                        foreach (PCBElementLocation location in CAMIntegration.Selection.GetXYDataOfSelectedElements(CAMObject, CurrentModel.Units).Select(t => new PCBElementLocation { X = t.Item1, Y = t.Item2, LayerNumber = t.Item3 }).ToList())
                        {
                            CurrentModel.ExcludedThtPads.Add(location);
                        }

                        if (origLayerVisibility == false) { CAMIntegration.Layer.SetVisibility(CAMObject, tmpPadLayer, false); }
                    }
                }

                // The scratch number comes from GetNextAvailableLayerNumber.
                // SelectAndIsolatePadComponents leaves the copied pads selected there when any
                // survive its area trim.
                var tmpLayer = this.GetNextAvailableLayerNumber(); //Se hace un aislamiento parcial en una capa temporal para reducir el tiempo de proceso
                this.SelectAndIsolatePadComponents(smartComp, tmpLayer);

                // If ConvertPad2Component returns false, a spot of height UndiscoveredSpotHeight
                // is added at the target's first location. It goes on the top component layer for
                // ISide 1 and on the bottom one otherwise.
                if (!this.ConvertPad2Component(smartComp, xMark, yMark, false, true))
                {
                    this.AddCustomComponentSpot(smartComp.FirstLocation.D_LocationX, smartComp.FirstLocation.D_LocationY, smartComp.ReferenceDesignator, (smartComp.PnpElement.ISide == 1 ? GetTopComponentLayerNumber() : GetBottomComponentLayerNumber()), UndiscoveredSpotHeight, 0);
                }
            }
        }   //ConvertSimilarPartNumber

        /// Este método obtiene el número de la siguiente capa disponible para crear una capeta nueva donde se opere sobre los datos del PCB
        /// si se desea evitar modificar el original
        /// <returns>Número entero del índice de la siguiente capa disponible</returns>
        public int GetNextAvailableLayerNumber()
        {
            // Takes the larger of the highlighted pad layer and the highest loaded layer. Example:
            // 12 and 9 give 13, while 12 and 15 give 16.
            int hPadLayer = GetHighlightedPadLayerNumber(), maxLoadedLayer = CAMIntegration.Layer.GetHighestLoadedLayer(CAMObject);

            // Se suma 1 para cogerse la posición de la siguiente para no sobreescribir en la anterior
            return (hPadLayer > maxLoadedLayer ? hPadLayer : maxLoadedLayer) + 1;

        }  //GetNextAvailableLayerNumber

        /// Este método aísla de las capas funcionales del shape un subtipo de elementos del PCB en una nueva capa,
        /// el subtipo está delimitado en el input parameter, pero de forma general se aísla la capa de los pads
        /// <param name="smartComponent">Objeto SmartComponent que contiene los datos relativos a un componente</param>
        /// <param name="destinyLayer">Número entero del índice de la capa de destino</param>
        public void SelectAndIsolatePadComponents(SmartComponent smartComponent, int destinyLayer)
        {
            this.GetVisibleLayers();

            // The pad layer is chosen by the component's side; a non-positive result leaves layers
            // and selection untouched.
            int padLayerNumber = GetPadComponentLayer(smartComponent.PnpElement.ISide);
            if (padLayerNumber > 0)
            {
                // Traces are hidden while the pads are picked and come back on after the area
                // trim. Only-current-layer mode is switched on here and is not switched off again
                // in this method.
                CAMIntegration.Display.SetTracesVisibility(CAMObject, false);

                CAMIntegration.Layer.OnlyCurrentLayer(CAMObject, true);

                // The pad layer's visibility is read before it is forced visible, and restored as
                // the last step.
                bool origPadLayerVisibility = CAMIntegration.Layer.IsVisible(CAMObject, padLayerNumber);
                CAMIntegration.Layer.SetCurrent(CAMObject, padLayerNumber);
                CAMIntegration.Layer.SetVisibility(CAMObject, padLayerNumber, true);

                CAMIntegration.Selection.Clear(CAMObject);
                // Selects by the centres of all of the component's pads (AllPads), adding to the
                // selection that was just cleared.
                this.SelectPadComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent });

                CAMIntegration.Tool.ReplicateSelected(CAMObject, destinyLayer);

                CAMIntegration.Layer.SetVisibility(CAMObject, destinyLayer, true);
                CAMIntegration.Layer.SetCurrent(CAMObject, destinyLayer);


                // When a single-board area with non-zero size is set, everything on the scratch
                // layer outside the rectangle from (X, Y) to (X + Width, Y + Height) is removed:
                // the region is selected, the selection inverted and then deleted. Only the
                // scratch layer is shown meanwhile, and the saved visible-layer list is reapplied
                // afterward.
                if (CurrentModel.SinglePcbArea != null && CurrentModel.SinglePcbArea?.Width != 0 && CurrentModel.SinglePcbArea?.Height != 0)
                {
                    string visLayers = GetVisibleLayers();
                    CAMIntegration.Layer.MakeOnlyVisible(CAMObject, destinyLayer.ToString());
                    CAMIntegration.Selection.SelectByIntersectionRegion(CAMObject, destinyLayer, (double)(CurrentModel.SinglePcbArea.X), (double)(CurrentModel.SinglePcbArea.Y), (double)((CurrentModel.SinglePcbArea.X + CurrentModel.SinglePcbArea.Width)), (double)((CurrentModel.SinglePcbArea.Y + CurrentModel.SinglePcbArea.Height)), CurrentModel.Units);
                    CAMIntegration.Selection.InvertSelection(CAMObject);
                    CAMIntegration.Selection.DeleteSelected(CAMObject);
                    CAMIntegration.Layer.MakeOnlyVisible(CAMObject, visLayers);
                }

                CAMIntegration.Display.SetTracesVisibility(CAMObject, true);

                // If elements remain, the whole scratch layer is left selected and current for the
                // caller. Otherwise the empty layer is hidden, its name cleared and the pad layer
                // made current again.
                if (CAMIntegration.Tool.CountActiveElements(CAMObject) > 0)
                {
                    CAMIntegration.Selection.SelectLayer(CAMObject, destinyLayer, "New");
                }
                else
                {
                    CAMIntegration.Layer.SetVisibility(CAMObject, destinyLayer, false);
                    CAMIntegration.Layer.SetName(CAMObject, destinyLayer, "");
                    CAMIntegration.Layer.SetCurrent(CAMObject, padLayerNumber);
                }
                CAMIntegration.Layer.SetVisibility(CAMObject, padLayerNumber, origPadLayerVisibility);
            }
        }  //SelectAndIsolatePadComponents

        #endregion

        #region MESHES HIGHLIGHT

        /// <summary>
        /// Draws one component on its side's highlight layer. CAM components have their component
        /// selection and their pad selection copied there, while spot components have their spot
        /// pad and text copied. Afterward PCBHightlightedRefDes holds only this reference, which
        /// HighlightMultipleComponentsTrigger diffs against. Exceptions go to logCallback as ERROR
        /// and are swallowed when no callback is given.
        /// </summary>
        public void SingleHighlightedComponent(SmartComponent smartComponent, Action<string, string, string> logCallback = null)
        {
            try
            {
                // Only Side.Top picks the top layers; any other ISide uses the bottom visible and
                // highlight layers.
                int refLayer = smartComponent.PnpElement.ISide == (int)PCBLayer.Side.Top ? CurrentModel.LayerNumbers.TopVisible : CurrentModel.LayerNumbers.BottomVisible;
                bool origLayerVisibility = CAMIntegration.Layer.IsVisible(CAMObject, refLayer);

                int origPadLayer = this.GetPadComponentLayer(smartComponent.PnpElement.ISide),
                    currentLayer = CAMIntegration.Layer.GetCurrent(CAMObject);

                int destinyLayer = smartComponent.PnpElement.ISide == (int)PCBLayer.Side.Top ? CurrentModel.LayerNumbers.TopHighlight : CurrentModel.LayerNumbers.BottomHighlight;

                // DeleteHighlightedElements runs before anything is copied, so earlier highlights
                // are not kept alongside this one.
                this.DeleteHighlightedElements();
                CAMIntegration.Selection.Clear(CAMObject);

                if (origLayerVisibility == false) { CAMIntegration.Layer.SetVisibility(CAMObject, refLayer, true); }

                CAMIntegration.Layer.SetCurrent(CAMObject, refLayer);

                if (smartComponent.IsCAMComponent)
                {
                    // The component is selected by reference designator on the visible layer and
                    // copied. Its pads are then selected on the pad layer and copied to the same
                    // highlight layer.
                    this.SelectComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent });

                    CAMIntegration.Tool.ReplicateSelected(CAMObject, destinyLayer);
                    CAMIntegration.Selection.Clear(CAMObject);

                    CAMIntegration.Layer.SetVisibility(CAMObject, origPadLayer, true);

                    CAMIntegration.Layer.SetCurrent(CAMObject, origPadLayer);
                    this.SelectPadComponentsFromCurrentLayer(new List<SmartComponent> { smartComponent });

                    CAMIntegration.Tool.ReplicateSelected(CAMObject, destinyLayer);
                    CAMIntegration.Selection.Clear(CAMObject);

                    // The pad layer is hidden here regardless of its state before the call.
                    CAMIntegration.Layer.SetVisibility(CAMObject, origPadLayer, false);
                }
                else
                {
                    CAMIntegration.Layer.SetVisibility(CAMObject, refLayer, true);

                    // Spot components are found through their spot-DCode pads and nearby text; see
                    // SelectSpotsFromCurrentLayer.
                    this.SelectSpotsFromCurrentLayer(new List<SmartComponent> { smartComponent });

                    CAMIntegration.Tool.ReplicateSelected(CAMObject, destinyLayer);
                }

                CAMIntegration.Selection.Clear(CAMObject);

                // Puts back the current layer and the reference layer's visibility as they were
                // read on entry.
                CAMIntegration.Layer.SetCurrent(CAMObject, currentLayer);

                if (origLayerVisibility == false) { CAMIntegration.Layer.SetVisibility(CAMObject, refLayer, false); }

                this.PCBHightlightedRefDes.Clear();
                this.PCBHightlightedRefDes.Add(smartComponent.ReferenceDesignator);
            }
            catch (Exception ex)
            {
                logCallback?.Invoke("ERROR", "SingleHighlightedComponent: " + ex.Message, ex.StackTrace);
            }
        }

        /// Este método gestiona los componentes que deben estar resaltados en el PCB según el array de "components" del model, busca en la lista
        /// de "PCBHightlightedRefDes", y vacía la lista de componentes que están en "PCBHightlightedRefDes", en otra lista de nombre "toAdd"
        /// que está vacía al comienzo, al final del método, los componentes de la capa "toAdd" se escriben en "PCBHightlightedRefDes" para que
        /// al próximo trigger, puedan encontrarlo y borrarlo de la imagen, ya que si ya no están visibles, no se borran; y se copian normalmente
        /// los componentes visibles a resaltar, en la imagen de la aplicación y en la lista de "PCBHightlightedRefDes"
        public void HighlightMultipleComponentsTrigger(HashSet<string> newSet, Action<string, string, string> logCallback = null)
        {
            try
            {
                int pcbElements = this.CurrentModel.SmartComponents.Count;
                int visibleRefDes = this.PCBVisibleRefDes.Count;

                // Does no CAM work when the request equals the set already recorded as
                // highlighted.
                if (newSet.SetEquals(this.PCBHightlightedRefDes)) return;

                // A request the size of PCBVisibleRefDes is served by copying every visible
                // element at once. This branch does not update PCBHightlightedRefDes.
                if (newSet.Count == visibleRefDes)
                {
                    // Each CAM step is timed with reloj, and its elapsed milliseconds are sent as
                    // a DEBUG message.
                    this.reloj.Restart();
                    this.ReplicateAllVisibleElementsAsHightlihgted();
                    this.reloj.Stop();
                    logCallback?.Invoke("DEBUG", "HighlightMultipleComponentsTrigger ReplicateAllVisibleElementsAsHightlihgted", "Elapsed Time: " + this.reloj.ElapsedMilliseconds + "ms");
                }
                else
                {
                    //Calcular los elementos a añadidos --> 20 + 3 * (X - Y)
                    //Calcular los elementos a remover --> 4 + 3 * (Y - X)
                    var toAdd = new HashSet<string>(newSet.Except(PCBHightlightedRefDes));
                    // toAdd and toDelete are the two set differences between the request and the
                    // recorded highlight.
                    var toDelete = new HashSet<string>(PCBHightlightedRefDes.Except(newSet));

                    var addSetCount = 20 + 3 * (toAdd.Count);
                    var removeSetCount = 4 + 3 * (toDelete.Count);
                    var replicateLayerCount = 2 + (newSet.Count * 3);

                    // Chooses the full redraw when its estimate, 2 + 3·|newSet|, is not above the
                    // add and remove estimates combined. Example: recorded {A, B, C} with request
                    // {D} gives add 23 and remove 13, sum 36 against redraw 5, so the whole
                    // request is redrawn. Recorded ten plus one new gives 23 + 4 = 27 against 35,
                    // so only the new one is added.
                    if (Math.Min(replicateLayerCount, addSetCount + removeSetCount) == (replicateLayerCount))
                    {
                        this.reloj.Restart();
                        this.DeleteHighlightedElements();
                        this.reloj.Stop();
                        logCallback?.Invoke("DEBUG", "HighlightMultipleComponentsTrigger DeleteHighlightedElements", "Elapsed Time: " + this.reloj.ElapsedMilliseconds + "ms");

                        this.reloj.Restart();
                        this.AddHighlightElementsOnPCB(newSet, logCallback);
                        this.reloj.Stop();
                        logCallback?.Invoke("DEBUG", "HighlightMultipleComponentsTrigger AddHighlightElementsOnPCB", "Elapsed Time: " + this.reloj.ElapsedMilliseconds + "ms");
                    }
                    else
                    {
                        this.reloj.Restart();
                        // Incremental path: removes only the dropped references, then draws only
                        // the new ones.
                        this.RemoveHighlightElementsOnPCB(toDelete);
                        this.reloj.Stop();
                        logCallback?.Invoke("DEBUG", "HighlightMultipleComponentsTrigger RemoveHighlightElementsOnPCB", "Elapsed Time: " + this.reloj.ElapsedMilliseconds + "ms");

                        this.reloj.Restart();
                        this.AddHighlightElementsOnPCB(toAdd, logCallback);
                        this.reloj.Stop();
                        logCallback?.Invoke("DEBUG", "HighlightMultipleComponentsTrigger AddHighlightElementsOnPCB", "Elapsed Time: " + this.reloj.ElapsedMilliseconds + "ms");

                    }

                    // Applying both differences leaves PCBHightlightedRefDes equal to newSet on
                    // either path, because old minus toDelete, joined with toAdd, is exactly
                    // newSet.
                    this.PCBHightlightedRefDes.ExceptWith(toDelete);
                    this.PCBHightlightedRefDes.UnionWith(toAdd);
                }
            }
            catch (Exception ex)
            {
                // An exception skips the remaining steps, including the bookkeeping update above,
                // and is reported as ERROR.
                logCallback?.Invoke("ERROR", "HighlightMultipleComponentsTrigger: " + ex.Message, ex.StackTrace);
            }
        }

        #endregion


        /// <summary>
        /// Turns pad centres into one "x y" line per point and selects the element closest to each
        /// point in a single call. With onlyFirstOcurrence only the first placement's pads are
        /// used, otherwise AllPads. The HashSet drops repeated coordinate strings.
        /// </summary>
        public void SelectPadComponentsFromCurrentLayer(List<SmartComponent> smartComponents, bool onlyFirstOcurrence = false)
        {
            var setPadCoord = new HashSet<string>();

            for (int iComp = 0; iComp < smartComponents.Count; iComp++)
            {
                if (onlyFirstOcurrence)
                {
                    for (int iPad = 0; iPad < smartComponents[iComp].Pads.FirstOrDefault().Count; iPad++)
                    {
                        setPadCoord.Add(smartComponents[iComp].Pads.FirstOrDefault()[iPad].centerX + " " + smartComponents[iComp].Pads.FirstOrDefault()[iPad].centerY);
                    }
                }
                else
                {
                    for (int iPad = 0; iPad < smartComponents[iComp].AllPads.Count; iPad++)
                    {
                        setPadCoord.Add(smartComponents[iComp].AllPads[iPad].centerX + " " + smartComponents[iComp].AllPads[iPad].centerY);
                    }
                }
            }

            // Add mode keeps any earlier selection; callers in this class clear the selection
            // beforehand when they want only these pads.
            CAMIntegration.Selection.SelectClosestFromMultiplePoints(CAMObject, "Add", string.Join("\n", setPadCoord), false, CurrentModel.Units);
        }

        /// <summary>
        /// Selects components by reference designator, passing the distinct names as one
        /// comma-separated list; onlyFirstOcurrence has no effect here.
        /// </summary>
        public void SelectComponentsFromCurrentLayer(List<SmartComponent> smartComponents, bool onlyFirstOcurrence = false)
        {
            var setRefDes = new HashSet<string>();

            for (int iComp = 0; iComp < smartComponents.Count; iComp++)
            {
                setRefDes.Add(smartComponents[iComp].ReferenceDesignator);
            }

            CAMIntegration.Selection.SelectMultipleComponents(CAMObject, string.Join(",", setRefDes));
        }

        /// <summary>
        /// Two passes select spot components. The first limits selection to pads with
        /// UNDISCOVERED_SPOT_DCODE and replaces the current selection. Its probe points sit at each
        /// location's Y raised by a tenth of UndiscoveredSpotHeight, written with 8 decimals.
        /// </summary>
        public void SelectSpotsFromCurrentLayer(List<SmartComponent> smartComponents, bool onlyFirstOcurrence = false)
        {
            var setPadCoord = new HashSet<string>();
            CAMIntegration.Tool.SetDCode(CAMObject, UNDISCOVERED_SPOT_DCODE);
            CAMIntegration.Selection.SelectOnlyCurrentDCode(CAMObject, true);
            CAMIntegration.Selection.SetSelectionCriteria(CAMObject, Selection.SelectionCriteria.Pads);
            for (int iComp = 0; iComp < smartComponents.Count; iComp++)
            {
                if (onlyFirstOcurrence)
                {
                    // onlyFirstOcurrence probes the first location without the height shift, while
                    // the text pass below always covers every location.
                    setPadCoord.Add(smartComponents[iComp].FirstLocation.X + " " + smartComponents[iComp].FirstLocation.Y);
                }
                else
                {
                    for (int iPad = 0; iPad < smartComponents[iComp].Locations.Count; iPad++)
                    {
                        // Example: a location at Y 50 with UndiscoveredSpotHeight 2 is probed at
                        // 50.2.
                        setPadCoord.Add(smartComponents[iComp].Locations[iPad].X + " " + Utility.ConvertDouble2String(smartComponents[iComp].Locations[iPad].D_LocationY + UndiscoveredSpotHeight * 0.1, 8));
                    }
                }
            }

            CAMIntegration.Selection.SelectClosestFromMultiplePoints(CAMObject, "New", string.Join("\n", setPadCoord), false, CurrentModel.Units);

            // The criteria and DCode filter are reset before the text pass, so that pass is not
            // limited to the spot DCode.
            CAMIntegration.Selection.SetSelectionCriteria(CAMObject, Selection.SelectionCriteria.Any);
            CAMIntegration.Selection.SelectOnlyCurrentDCode(CAMObject, false);

            setPadCoord.Clear();
            CAMIntegration.Selection.SetSelectionCriteria(CAMObject, Selection.SelectionCriteria.Text);
            for (int iComp = 0; iComp < smartComponents.Count; iComp++)
            {
                for (int iPad = 0; iPad < smartComponents[iComp].Locations.Count; iPad++)
                {
                    // Text is probed TextHeight below each location and formatted with the
                    // invariant culture; Y 50 with TextHeight 1 gives a probe at 49.
                    setPadCoord.Add(smartComponents[iComp].Locations[iPad].X + " " + (smartComponents[iComp].Locations[iPad].D_LocationY - TextHeight).ToString(CultureInfo.InvariantCulture));
                }
            }

            // Add mode joins the text elements to the spot pads already selected.
            CAMIntegration.Selection.SelectClosestFromMultiplePoints(CAMObject, "Add", string.Join("\n", setPadCoord), false, CurrentModel.Units);

            CAMIntegration.Selection.SetSelectionCriteria(CAMObject, Selection.SelectionCriteria.Any);
        }

        /// <summary>
        /// Copies the given references onto the highlight layers without removing anything already
        /// there.
        /// </summary>
        public void AddHighlightElementsOnPCB(HashSet<string> addSet, Action<string, string, string> logCallback = null)
        {
            try
            {
                var components2Add = new List<SmartComponent>(addSet.Count);
                foreach (var id in addSet)
                {
                    // Identifiers absent from CurrentModel.SmartComponents are skipped without
                    // notice.
                    if (CurrentModel.SmartComponents.ContainsKey(id))
                    {
                        components2Add.Add(CurrentModel.SmartComponents[id]);
                    }
                }

                int count = components2Add.Count;
                var topCamComps = new List<SmartComponent>(count);
                var topSpotComps = new List<SmartComponent>(count);
                var botCamComps = new List<SmartComponent>(count);
                var botSpotComps = new List<SmartComponent>(count);
                for (int index = 0; index < count; index++)
                {
                    SmartComponent item = components2Add[index];
                    // Components are split by side and by CAM versus spot; any ISide other than 1
                    // or −1 is ignored.
                    if (item.PnpElement.ISide == 1)
                    {
                        if (!item.IsCAMComponent)
                            topSpotComps.Add(item);
                        else
                            topCamComps.Add(item);
                    }
                    else if (item.PnpElement.ISide == -1)
                    {
                        if (!item.IsCAMComponent)
                            botSpotComps.Add(item);
                        else
                            botCamComps.Add(item);
                    }
                }
                int origPadLayer = this.GetPadComponentLayer((int)PCBLayer.Side.Top),
                    topLayer = CurrentModel.LayerNumbers.TopVisible;

                // The top side is processed only when a top pad layer exists. This check also
                // gates spot components, even though they are copied from the visible layer.
                if (origPadLayer > 0)
                {
                    if (topCamComps.Count != 0 || topSpotComps.Count != 0)
                    {
                        bool origTopLayer = CAMIntegration.Layer.IsVisible(CAMObject, topLayer), origPadCompLayer = CAMIntegration.Layer.IsVisible(CAMObject, origPadLayer);

                        //Se copian los pads y los spots visibles en las capas seleccionadas
                        CAMIntegration.Selection.Clear(CAMObject);
                        if (origTopLayer == false) { CAMIntegration.Layer.SetVisibility(CAMObject, topLayer, true); }
                        CAMIntegration.Layer.SetCurrent(CAMObject, topLayer);

                        // Spots are copied first while the visible layer is current. CAM
                        // components follow, first their component elements and then their pads
                        // from the pad layer, with the selection cleared after each copy.
                        if (topSpotComps.Count != 0)
                        {
                            this.SelectSpotsFromCurrentLayer(topSpotComps);
                            CAMIntegration.Tool.ReplicateSelected(CAMObject, CurrentModel.LayerNumbers.TopHighlight);
                            CAMIntegration.Selection.Clear(CAMObject);
                        }

                        if (topCamComps.Count != 0)
                        {
                            this.SelectComponentsFromCurrentLayer(topCamComps);
                            CAMIntegration.Tool.ReplicateSelected(CAMObject, CurrentModel.LayerNumbers.TopHighlight);
                            CAMIntegration.Selection.Clear(CAMObject);

                            if (origPadCompLayer == false) { CAMIntegration.Layer.SetVisibility(CAMObject, origPadLayer, true); }
                            CAMIntegration.Layer.SetCurrent(CAMObject, origPadLayer);
                            this.SelectPadComponentsFromCurrentLayer(topCamComps);

                            CAMIntegration.Tool.ReplicateSelected(CAMObject, CurrentModel.LayerNumbers.TopHighlight);
                            CAMIntegration.Selection.Clear(CAMObject);
                        }
                        // Each layer is hidden again only if it was hidden on entry.
                        if (origPadCompLayer == false) { CAMIntegration.Layer.SetVisibility(CAMObject, origPadLayer, false); }

                        if (origTopLayer == false) { CAMIntegration.Layer.SetVisibility(CAMObject, topLayer, false); }
                    }
                }

                // The bottom side repeats the same steps with the bottom layers and the bottom
                // highlight layer.
                origPadLayer = this.GetPadComponentLayer((int)PCBLayer.Side.Bottom);
                int botLayer = CurrentModel.LayerNumbers.BottomVisible;

                if (origPadLayer > 0)
                {
                    if (botCamComps.Count != 0 || botSpotComps.Count != 0)
                    {
                        bool origBotLayer = CAMIntegration.Layer.IsVisible(CAMObject, botLayer), origPadCompLayer = CAMIntegration.Layer.IsVisible(CAMObject, origPadLayer);

                        //Se copian los pads y los spots visibles en las capas seleccionadas
                        CAMIntegration.Selection.Clear(CAMObject);
                        if (origBotLayer == false) { CAMIntegration.Layer.SetVisibility(CAMObject, botLayer, true); }
                        CAMIntegration.Layer.SetCurrent(CAMObject, botLayer);

                        if (botSpotComps.Count != 0)
                        {
                            this.SelectSpotsFromCurrentLayer(botSpotComps);
                            CAMIntegration.Tool.ReplicateSelected(CAMObject, CurrentModel.LayerNumbers.BottomHighlight);
                            CAMIntegration.Selection.Clear(CAMObject);
                        }

                        if (botCamComps.Count != 0)
                        {
                            this.SelectComponentsFromCurrentLayer(botCamComps);
                            CAMIntegration.Tool.ReplicateSelected(CAMObject, CurrentModel.LayerNumbers.BottomHighlight);
                            CAMIntegration.Selection.Clear(CAMObject);

                            if (origPadCompLayer == false) { CAMIntegration.Layer.SetVisibility(CAMObject, origPadLayer, true); }
                            CAMIntegration.Layer.SetCurrent(CAMObject, origPadLayer);
                            this.SelectPadComponentsFromCurrentLayer(botCamComps);

                            CAMIntegration.Tool.ReplicateSelected(CAMObject, CurrentModel.LayerNumbers.BottomHighlight);
                            CAMIntegration.Selection.Clear(CAMObject);
                        }
                        if (origPadCompLayer == false) { CAMIntegration.Layer.SetVisibility(CAMObject, origPadLayer, false); }

                        if (origBotLayer == false) { CAMIntegration.Layer.SetVisibility(CAMObject, botLayer, false); }
                    }
                }

                // The selection is left empty; the current layer stays at whichever layer was set
                // last.
                CAMIntegration.Selection.Clear(CAMObject);
            }
            catch (Exception ex)
            {
                // Errors are logged without the method-name prefix that the other methods here
                // add.
                logCallback?.Invoke("ERROR", ex.Message, ex.StackTrace);
            }
        }
    }
}
