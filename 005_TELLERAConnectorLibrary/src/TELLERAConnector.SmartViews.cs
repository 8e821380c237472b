/*
 * Keeps the saved smart views and the component list behind them, and draws overlays through
 * CAMIntegration calls on the shared CAMObject. UpdateDataItems rebuilds
 * CurrentWorkingArea.ListComponents from CurrentModel.SmartComponents, either one row per
 * component or merged by Internal_PN, and then reapplies the current filters.
 * SaveSmartViewFromCurrentSettings adds or renames a view in either the static GlobalTemplatesSV
 * list or CurrentModel.ProjectSmartViews. LoadTemplateViewsFromFile and SaveSmartViewsOnFile move
 * view lists to and from XML files. Several drawing methods change the CAM object's current layer,
 * units, view center, visible layers or running mode, and set them back before returning.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using CAMIntegration;
using TELLERAFileSystem;
using System.Xml.Serialization;
using CustomWidgets;
using System.Security.Cryptography;

namespace TELLERAConnectorLibrary
{
    public partial class TELLERAConnector
    {
        private static readonly object _lock = new object();
        private static readonly object _syncLock = new object();

        private static string FilePath = "TELLERAConnector.dat";
        private static readonly string FileName = "TELLERAConnector.dat";
        private static string ViewMode = "COLOR";
        private static string PadComponentLayer = "SM";
        private static int UNDISCOVERED_SPOT_DCODE = 5003;
        private static int ANY_NEW_PAD_DCODE = 5004;

        private static CAMObject _CAMObject = null;

        /// <summary>
        /// Static, so every TELLERAConnector instance shares it. LoadTemplateViewsFromFile replaces
        /// its whole content, and SaveSmartViewFromCurrentSettings appends to it or edits it when
        /// item.IsGlobal is set.
        /// </summary>
        private static List<SmartView> GlobalTemplatesSV = new List<SmartView>();

        private static string date = "RWVneXcyYVdQWEJvZDNmZDVWRU94Z0gw";

        /// <summary>
        /// Draws a dark red box just above the whole drawing and writes the text, centred, inside
        /// it on its own yellow layer. A null or empty text returns before anything changes. The
        /// current layer and the view center are read first and restored at the end.
        /// </summary>
        public void ShowSmartViewDescription(string text)
        {
            if (string.IsNullOrEmpty(text))
                return;

            double height = 0;
            int currentLayer = Layer.GetCurrent(CAMObject);
            string[] center = Display.GetViewCenter(CAMObject, CurrentModel.Units);

            // Clearing both description layers first means a repeated call replaces the previous
            // box and text instead of stacking a second copy on top.
            Layer.Delete(CAMObject, GetViewDescriptionBgLayerNumber(), false);
            Layer.Delete(CAMObject, GetViewDescriptionTextLayerNumber(), false);

            //Get limits
            Selection.SelectAll(CAMObject);
            // Takes the limits of everything drawn. Here Y1 is used as the top edge and X1/X2 as
            // the horizontal extent, so the box is placed above the drawing.
            Selection.SelectionProperties props = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
            Selection.Clear(CAMObject);

            //create a rectangle above the view starting from the top limit
            Layer.SetCurrent(CAMObject, GetViewDescriptionBgLayerNumber());
            Layer.SetVisibility(CAMObject, GetViewDescriptionBgLayerNumber(), true);
            Layer.SetName(CAMObject, GetViewDescriptionBgLayerNumber(), "ViewDescription - Background");
            Layer.SetColor(CAMObject, GetViewDescriptionBgLayerNumber(), (int)Layer.Color.DarkRed);

            // The box height is a quarter of the drawing width, and the box spans from half a
            // height to one and a half heights above the top edge. For example, a drawing 40 units
            // wide gives height 10 and a frame from Y1+5 to Y1+15.
            height = Math.Abs(Utility.ConvertString2Double(props.X2) - Utility.ConvertString2Double(props.X1)) / 4;
            double y2 = Utility.ConvertString2Double(props.Y1) + (height / 2) * 3; //3 espaços, 1 ocupado pelo texto.
            double y1 = Utility.ConvertString2Double(props.Y1) + (height / 2);

            Display.DrawFrame(CAMObject, 
                              Utility.ConvertString2Double(props.X2),
                              y2,
                              Utility.ConvertString2Double(props.X1),
                              y1,
                              CurrentModel.Units);
            Tool.InsertPoligonOnFrame(CAMObject);

            //Insert Text
            //Increase X size of the text to maximize with the area. And then calculate the X size
            var textHeight = height / 6;
            var theoricLen = Math.Abs(Utility.ConvertString2Double(props.X2) - Utility.ConvertString2Double(props.X1)) * (1 / textHeight);
            text = TELLERAConnector.CenterText(text, (int)theoricLen);

            Layer.SetCurrent(CAMObject, GetViewDescriptionTextLayerNumber());
            Layer.SetVisibility(CAMObject, GetViewDescriptionTextLayerNumber(), true);
            Layer.SetName(CAMObject, GetViewDescriptionTextLayerNumber(), "ViewDescription - Text");
            Layer.SetColor(CAMObject, GetViewDescriptionTextLayerNumber(), (int)Layer.Color.Yellow);

            // The display units are switched to the model units so that textHeight is read in the
            // same units as the limits above, and then put back.
            string prevUnit = Display.Units(CAMObject);
            Display.SetUnits(CAMObject, CurrentModel.Units);
            Tool.InsertText(CAMObject, text, 10, textHeight, false);
            Display.SetUnits(CAMObject, prevUnit);

            //find the text bounding box
            Selection.SelectionProperties propsText = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

            //calculate the X and Y delta, and apply
            double x1 = Utility.ConvertString2Double(propsText.X1);
            double y1text = Utility.ConvertString2Double(propsText.Y1);
            double x2 = Utility.ConvertString2Double(propsText.X2);
            double y2text = Utility.ConvertString2Double(propsText.Y2);

            // Midpoint of the text's bounding box on each axis.
            double cX = x2 + (x1 - x2) * 0.5;
            double cY = y2text + (y1text - y2text) * 0.5;

            // Shifts the text so its center lands on the drawing's horizontal center and at
            // Y1+height, which is the vertical middle of the frame (Y1+0.5h to Y1+1.5h).
            Tool.MoveSelected(CAMObject,
                              Utility.ConvertString2Double(props.CenterX) - cX,
                              Utility.ConvertString2Double(props.Y1) + height - cY,
                              CurrentModel.Units);
            Selection.Clear(CAMObject);

            // Drawing and moving can pan the view, so the center saved at the start is put back.
            Display.SetViewCenter(CAMObject, center[0], center[1], CurrentModel.Units);
            Layer.SetCurrent(CAMObject, currentLayer);
        }

        /// <summary>
        /// Word-wraps the text to lines of at most maxLen characters, centres each line with
        /// leading spaces only, and joins the lines with CRLF. Runs of spaces collapse to one, and
        /// a text with no words gives an empty string.
        /// </summary>
        public static string CenterText(string text, int maxLen)
        {
            var words = text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            var lines = new List<string>();
            var current = new List<string>();
            int currentLength = 0;

            foreach (var word in words)
            {
                // current.Count stands for the spaces needed between the words already on the line
                // plus the one before the new word. For example, with maxLen 10, "ab cd" (length
                // 4, 2 words) plus "efgh" gives 4 + 4 + 2 = 10, which still fits. A single word
                // longer than maxLen still gets a line of its own.
                if (current.Count > 0 && currentLength + word.Length + current.Count > maxLen)
                {
                    lines.Add(CenterLine(current, maxLen));
                    current.Clear();
                    currentLength = 0;
                }

                current.Add(word);
                currentLength += word.Length;
            }

            if (current.Count > 0)
                lines.Add(CenterLine(current, maxLen));

            return string.Join("\r\n", lines);
        }

        /// <summary>
        /// Pads on the left with half the free space, rounded down. For example, "abc" with maxLen
        /// 10 gets 3 spaces. A line longer than maxLen gets negative padding and is returned
        /// unchanged.
        /// </summary>
        private static string CenterLine(List<string> words, int maxLen)
        {
            var line = string.Join(" ", words);
            int padding = (maxLen - line.Length) / 2;
            return padding > 0 ? new string(' ', padding) + line : line;
        }

        /// <summary>
        /// Index 0 gives one row per smart component. Any other index merges components that share
        /// an Internal_PN into the first row added for that part number. Merged rows join their
        /// designators with ", ", count members, and summarise mixed fields.
        /// </summary>
        public void UpdateDataItems(int groupByIndex)
        {
            CurrentWorkingArea.ListComponents.Clear();
            
            if (groupByIndex == 0)
            {
                CurrentModel.SmartComponents.Select((x)=> { return x.Value; }).ToList().ForEach((sc) =>
                {
                    PCBDataItem tmpItem = PCBDataItem.BuildFromSmartComponent(sc);

                    CurrentWorkingArea.ListComponents.Add(tmpItem);
                });
            }
            else
            {
                CurrentModel.SmartComponents.Select((x) => { return x.Value; }).ToList().ForEach((sc) =>
                {
                    PCBDataItem tmpItem = PCBDataItem.BuildFromSmartComponent(sc);
                    // Only the first row with the same Internal_PN is merged into. In grouping
                    // mode there is never more than one such row, because later matches are folded
                    // in rather than added.
                    PCBDataItem[] resultList = CurrentWorkingArea.ListComponents.Where((c) => { return c.Internal_PN == tmpItem.Internal_PN; }).ToArray();
                    if (resultList.Count() == 0)
                    {
                        CurrentWorkingArea.ListComponents.Add(tmpItem);
                        return;
                    }
                    
                    var found = resultList[0];

                    if (String.IsNullOrEmpty(found.ReferenceDesignator.Trim()))
                    {
                        found.ReferenceDesignator = sc.ReferenceDesignator;
                    }
                    else
                    {
                        found.ReferenceDesignator = found.ReferenceDesignator + ", " + sc.ReferenceDesignator;
                    }

                    found.ComponentCount = found.ComponentCount + 1;

                    // Once two different values have been joined, for example "Place" and "DNP"
                    // giving "Place, DNP", the comma split yields 2 parts, which equals the number
                    // of known values, so the field becomes "All". After that, further members no
                    // longer change it.
                    if (found.DoPopulate != tmpItem.DoPopulate && found.DoPopulate != "All")
                    {
                        String[] values = { "Place", "DNP" };
                        found.DoPopulate = found.DoPopulate + ", " + tmpItem.DoPopulate;

                        if (found.DoPopulate.Split(',').Count() == values.Length)
                            found.DoPopulate = "All";
                    }

                    // Follows the same joining and collapse-to-"All" rule as DoPopulate, using the
                    // two identification states.
                    if ((found.Identified != tmpItem.Identified) && (found.Identified != "All"))
                    {
                        String[] values = { "Identified", "Not Identified" };
                        found.Identified = found.Identified + ", " + tmpItem.Identified;

                        if (found.Identified.Split(',').Count() == values.Length)
                            found.Identified = "All";
                    }

                    // A side mismatch where either side is "Not Available", or where the group is
                    // already "Warning", marks the group "Warning". The return only ends this
                    // component's lambda. Any other two-part result collapses to "Both".
                    if (found.PCBSide != tmpItem.PCBSide)
                    {
                        if (found.PCBSide == "Not Available" || found.PCBSide == "Warning" || tmpItem.PCBSide == "Not Available")
                        {
                            found.PCBSide = "Warning";
                            return;
                        }

                        String[] values = { "Top", "Bottom" };
                        found.PCBSide = found.Identified + ", " + tmpItem.PCBSide;

                        if (found.PCBSide.Split(',').Count() == values.Length)
                            found.PCBSide = "Both";
                    }
                });
            }

            // Filters are reapplied after the list is rebuilt so the visible subset matches the
            // new rows.
            ReloadVisibleComponentsWithFilters();
        }

        public void ReloadVisibleComponentsWithFilters()
        {
            // ToDictionary hands ApplySmartViewFilters a new dictionary built from CurrentFilters
            // rather than the collection itself.
            SmartView.ApplySmartViewFilters(CurrentFilters.ToDictionary(kv => kv.Key, kv => kv.Value), CurrentWorkingArea, CurrentModel.SmartComponents);
        }

        /// <summary>
        /// Returns an empty string on success or a user message on failure. Names are matched
        /// case-insensitively within the target list, global or project. When editing, only Name
        /// and Description of the view found by Hash are updated. A new view also captures the
        /// current filters, environment settings, a clone of the working area, the zoom, the view
        /// center and the marker.
        /// </summary>
        public String SaveSmartViewFromCurrentSettings(SmartViewItem item, bool isEditting)
        {
            SmartView sv = null;
            if (item.IsGlobal)
                sv = GlobalTemplatesSV.FirstOrDefault((p) => { return string.Equals(item.Name, p.Name, StringComparison.OrdinalIgnoreCase); });
            else
                sv = CurrentModel.ProjectSmartViews.FirstOrDefault((p) => { return string.Equals(item.Name, p.Name, StringComparison.OrdinalIgnoreCase); });

            List<SmartFilterEntry> filterList = new List<SmartFilterEntry>();
            CurrentFilterList.ForEach((f) =>
            {
                filterList.Add(new SmartFilterEntry() { Key = f.Key, Value = f.Value });
            });

            List<SmartFilterEntry> environmentList = new List<SmartFilterEntry>();
            CurrentEnvironmentList.ForEach((env) =>
            {
                environmentList.Add(new SmartFilterEntry() { Key = env.Key, Value = env.Value });
            });

            if (isEditting)
            {
                // A name clash counts only if it belongs to a different view (different Hash), so
                // a view keeps its own name when just its description is edited.
                if (sv != null && sv.Hash != item.Hash)
                {
                    //Name already exists
                    return "Name with value '" + item.Name + "' already exists. Name field must be unique.";
                }

                if (item.IsGlobal)
                    sv = GlobalTemplatesSV.FirstOrDefault((p) => { return string.Equals(item.Hash, p.Hash, StringComparison.OrdinalIgnoreCase); });
                else
                    sv = CurrentModel.ProjectSmartViews.FirstOrDefault((p) => { return string.Equals(item.Hash, p.Hash, StringComparison.OrdinalIgnoreCase); });

                if (sv == null)
                {
                    return "Element to modify does not exists.";
                }

                sv.Name = item.Name;
                sv.Description = item.Description;
            }
            else
            {
                if (sv != null)
                {
                    //Name already exists
                    return "Name with value '" + item.Name + "' already exists. Name field must be unique.";
                }

                // The hash mixes the name with a new GUID, so two views created under the same
                // name in different lists still get distinct identifiers.
                sv = new SmartView
                {
                    Hash = Utility.ComputeSha256Hash(item.Name + Guid.NewGuid().ToString()),
                    Name = item.Name,
                    Description = item.Description,
                    SmartFilterList = filterList,
                    EnvironmentSettingsList = environmentList,
                    WorkingArea = CurrentWorkingArea.Clone(),
                    Marker = Tool.IsMarkerVisible(CAMObject) ? Tool.GetMarker(CAMObject, CurrentModel.Units) : ""
                };

                sv.WorkingArea.ZoomLevel = Utility.ConvertString2Double(Display.GetZoom(CAMObject));
                // Stored as "x, y" from the two center strings the display returns.
                sv.WorkingArea.Center = String.Join(", ", Display.GetViewCenter(CAMObject, CurrentModel.Units));

                if (item.IsGlobal)
                    GlobalTemplatesSV.Add(sv);
                else
                    CurrentModel.ProjectSmartViews.Add(sv);
            }

            return "";
        }

        /// <summary>
        /// Writes the whole list as XML, overwriting any existing file, and creates the folder if
        /// needed. Any exception is swallowed and reported only as false.
        /// </summary>
        public bool SaveSmartViewsOnFile(string fullPath, List<SmartView> list)
        {
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(List<SmartView>));
                string dirPath = Path.GetDirectoryName(fullPath);

                if (!Directory.Exists(dirPath))
                    Directory.CreateDirectory(dirPath);

                using (StreamWriter sw = new StreamWriter(fullPath))
                {
                    serializer.Serialize(sw, list);
                    sw.Close();
                }

                return true;
            }
            catch (Exception)
            {
            }

            return false;
        }

        /// <summary>
        /// Optionally seeds or refreshes fullPath from templateFile, then loads the XML list at
        /// fullPath into GlobalTemplatesSV. Any failure, including a bad path, a copy error or
        /// invalid XML, is swallowed. The list is then cleared and left empty, because the clear
        /// and refill run whether or not loading succeeded.
        /// </summary>
        public void LoadTemplateViewsFromFile(string fullPath, string templateFile = null)
        {
            var result = new List<SmartView>();

            try
            {
                if (string.IsNullOrWhiteSpace(fullPath))
                    throw new ArgumentException("fullPath can not be empty or null.", nameof(fullPath));

                string path = Path.GetFullPath(fullPath);
                string dir = Path.GetDirectoryName(path);

                if (!string.IsNullOrEmpty(dir))
                    Directory.CreateDirectory(dir);

                if (!string.IsNullOrWhiteSpace(templateFile) && File.Exists(templateFile))
                {
                    string src = Path.GetFullPath(templateFile);

                    // Comparing full paths case-insensitively skips the copy when the template and
                    // the target are the same file.
                    if (!string.Equals(src, path, StringComparison.OrdinalIgnoreCase))
                    {
                        if (!File.Exists(path))
                        {
                            File.Copy(src, path, overwrite: false);
                        }
                        else
                        {
                            bool sameContent = HaveSameContent(path, src);

                            if (!sameContent)
                            {
                                // The template is first copied into the target's own folder under
                                // a random .svf name, so File.Replace, which needs both files on
                                // the same volume, can swap it in.
                                string tempCopyPath = Path.Combine(dir, Guid.NewGuid().ToString("N") + ".svf");
                                File.Copy(src, tempCopyPath, overwrite: false);

                                try
                                {
                                    File.Replace(tempCopyPath, path, null);
                                }
                                catch
                                {
                                    // If the replace fails, the target is overwritten directly
                                    // from the temporary copy and the copy is removed. The
                                    // exception is still rethrown, which sends control to the
                                    // outer catch and leaves the global list empty.
                                    if (File.Exists(tempCopyPath))
                                    {
                                        File.Copy(tempCopyPath, path, overwrite: true);
                                        try { File.Delete(tempCopyPath); } catch { }
                                    }
                                    throw;
                                }
                            }
                        }
                    }
                }

                if (File.Exists(path))
                {
                    var ser = new XmlSerializer(typeof(List<SmartView>));

                    using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
                    {
                        // A zero-length file is treated as holding no views rather than passed to
                        // the deserializer, which would throw on it.
                        if (fs.Length > 0)
                        {
                            var views = ser.Deserialize(fs) as List<SmartView>;
                            if (views != null)
                                result = views;
                        }
                    }
                }
            }
            catch
            {
                // ignore
            }

            GlobalTemplatesSV.Clear();
            GlobalTemplatesSV.AddRange(result);
        }

        /// <summary>
        /// Different sizes settle the answer without reading either file. Otherwise both files are
        /// hashed with SHA-256 and the digests compared byte by byte. Either file missing makes
        /// FileInfo.Length throw.
        /// </summary>
        public static bool HaveSameContent(string file1, string file2)
        {
            var fi1 = new FileInfo(file1);
            var fi2 = new FileInfo(file2);

            if (fi1.Length != fi2.Length)
                return false;

            byte[] h1 = ComputeSha256(file1);
            byte[] h2 = ComputeSha256(file2);

            if (h1.Length != h2.Length)
                return false;

            for (int i = 0; i < h1.Length; i++)
                if (h1[i] != h2[i])
                    return false;

            return true;
        }

        /// <summary>
        /// Reads through a 64 KB buffer. FileShare.Read lets other readers keep the file open
        /// during hashing.
        /// </summary>
        private static byte[] ComputeSha256(string path)
        {
            using (var sha256 = SHA256.Create())
            using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
            using (var bs = new BufferedStream(fs, 1 << 16)) // 64KB buffer
            {
                return sha256.ComputeHash(bs);
            }
        }

        /// <summary>
        /// Shows or hides the top and bottom component layers together. A layer number of 0 or less
        /// is skipped.
        /// </summary>
        public void ChangeComponentsVisibleLayersVisibility(bool visibility)
        {
            int topVisibleLayerNumber = CurrentModel.LayerNumbers.TopVisible;
            if (topVisibleLayerNumber > 0)
                Layer.SetVisibility(CAMObject, topVisibleLayerNumber, visibility);

            int bottomVisibleLayerNumber = CurrentModel.LayerNumbers.BottomVisible;
            if (bottomVisibleLayerNumber > 0)
                Layer.SetVisibility(CAMObject, bottomVisibleLayerNumber, visibility);
        }

        /// <summary>
        /// Marks one component's first location on the top highlighted layer when ISide is 1,
        /// otherwise on the bottom one. A reference designator not in SmartComponents does nothing.
        /// </summary>
        public void ShowSingleSpotLocation(string refdes)
        {
            if (CurrentModel.SmartComponents.ContainsKey(refdes))
            {
                SmartComponent sc = CurrentModel.SmartComponents[refdes];
                AddCustomComponentSpot(sc.FirstLocation.D_LocationX,
                                       sc.FirstLocation.D_LocationY,
                                       refdes,
                                       (sc.PnpElement.ISide == 1) ? GetTopHighlightedLayerNumber() : GetBottomHighlightedLayerNumber(),
                                       TELLERAConnector.UndiscoveredSpotHeight,
                                       0);
            }
        }

        /// <summary>
        /// Marks every component on its side's visible layer. Only ISide 1 (top) and -1 (bottom)
        /// are drawn, so any other side value is skipped.
        /// </summary>
        public void ShowMasterPCBSpotLocation()
        {
            foreach (SmartComponent sc in (CurrentModel.SmartComponents.Values))
            {
                if (sc.PnpElement.ISide == 1) //Top
                {
                    AddCustomComponentSpot(sc.FirstLocation.D_LocationX,
                                          sc.FirstLocation.D_LocationY,
                                          sc.ReferenceDesignator,
                                          GetTopVisibleLayerNumber(),
                                          TELLERAConnector.UndiscoveredSpotHeight,
                                          0); 
                }
                else if (sc.PnpElement.ISide == -1) //Bottom
                {
                    AddCustomComponentSpot(sc.FirstLocation.D_LocationX, 
                                          sc.FirstLocation.D_LocationY,
                                          sc.ReferenceDesignator,
                                          GetBottomVisibleLayerNumber(),
                                          TELLERAConnector.UndiscoveredSpotHeight,
                                          0);

                }
            }
        }

        /// <summary>
        /// Briefly shows and selects only the pad component layers, reads their combined limits,
        /// then restores the previous visible layers and running mode. The result is a rectangle at
        /// 6 decimal places.
        /// </summary>
        public FloatRectangle GetSolderMaskBoundingBox()
        {
            string visibleLayers = GetVisibleLayers();
            string runningMode = CAMIntegration.Display.GetRunningMode(CAMObject);
            string layersStr = "";

            // Builds a comma-separated layer list from whichever sides have a layer number above
            // 0. For example, top 12 and bottom 13 give "12, 13", and a bottom-only board gives
            // just "13".
            if (GetPadComponentLayer(1) > 0)
                layersStr = GetPadComponentLayer(1).ToString();            

            if (GetPadComponentLayer(-1) > 0)
            {
                layersStr = layersStr == "" ? layersStr : layersStr + ", ";
                layersStr += GetPadComponentLayer(-1).ToString();
            }

            // The running mode read above is restored once the selection has been measured.
            CAMIntegration.Display.RunBackground(CAMObject);
            CAMIntegration.Layer.MakeOnlyVisible(CAMObject, layersStr);
            CAMIntegration.Selection.SelectLayers(CAMObject, layersStr);
            CAMIntegration.Selection.SelectionProperties result = CAMIntegration.Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);

            CAMIntegration.Selection.Clear(CAMObject);
            CAMIntegration.Layer.MakeOnlyVisible(CAMObject, visibleLayers);
            CAMIntegration.Display.SetRunningMode(CAMObject, runningMode);

            FloatRectangle rect = new FloatRectangle();
            // X2/Y2 is the minimum corner (ExtractPropertiesFromSelected puts the lower-left
            // limits there), and the width and height are the extents measured from it, at 6
            // decimal places.
            rect.X = Utility.ConvertString2Decimal(result.X2, 6);
            rect.Y = Utility.ConvertString2Decimal(result.Y2, 6);
            rect.Width = Utility.ConvertString2Decimal(result.X1, 6) - rect.X;
            rect.Height = Utility.ConvertString2Decimal(result.Y1, 6) - rect.Y;

            return rect;
        }
    }

    public enum PCBEvent { Selection, ComponentsVisibility, Filter, SELECTION_FAIL_NAME, CHANGE_POSITION_FILE, SELECTION_CUSTOM_N_TERMINAL }
}
