/*
 * Holds the single connector between a CAM session and a PCB model, saves and loads that model as
 * an encrypted file in the job directory, and drives CAM layers to show component pads.
 * GetInstance or Instance builds the one shared object, and Load then replaces its empty model
 * with the one on disk when the file can be read. Save serializes the model, encrypts it beside
 * the old file, swaps it into place, refreshes modelFingerprint and exports the component layers
 * so RestoreCAM2PreviousLoaded can bring them back. Component and working-area methods keep
 * CurrentModel.SmartComponents and CurrentWorkingArea in step. The cyan pad methods build a
 * temporary highlight pad layer and put layer visibility back when they fail.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Security.Cryptography;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Collections.ObjectModel;
using System.Reflection;
using TELLERAFileSystem;
using CAMIntegration;
using System.Diagnostics;

namespace TELLERAConnectorLibrary
{
    public partial class TELLERAConnector
    {
        public bool avoidChangeVisibleLayersVisibility = false;
        /// <summary>
        /// The one shared connector. It is assigned before Load runs, so Load's calls to Instance
        /// return this object and do not start a second build.
        /// </summary>
        private static TELLERAConnector _instance;

        /// <summary>
        /// Stays null until RebuildIndexAlgorithm runs, so GetSmartComponentsByMpn needs that call
        /// first.
        /// </summary>
        private DynamicComponentIndex mpnIndex;
        public IReadOnlyDictionary<string, string> CurrentFilters
        {
            get
            {
                // Gives back a new dictionary each time. A repeated Key in CurrentFilterList makes
                // ToDictionary throw ArgumentException.
                if (CurrentFilterList == null) { return new Dictionary<string, string>(); }
                return CurrentFilterList.ToDictionary(kv => kv.Key, kv => kv.Value);
            }
        }
        private PCBModel CurrentModel { get; set; }
        public static TELLERAConnector Instance
        {
            get
            {
                // Double-checked locking pattern for thread safety
                if (_instance == null)
                {
                    // The second null check inside the lock keeps two threads that both saw null
                    // from each building a connector.
                    lock (_lock)
                    {
                        if (_instance == null)
                        {
                            _instance = new TELLERAConnector();
                            // Runs once, right after the first connector is assigned. A missing or
                            // unreadable file leaves the fresh empty PCBModel in place.
                            Load();
                        }
                    }
                }
                return _instance;
            }
        }

        private Stopwatch reloj = new Stopwatch();

        public static CAMObject CAMObject
        {
            get
            {
                return _CAMObject;
            }
        }


        /// <summary>
        /// These sets hold single reference designators expanded from the data items, so one that
        /// is added twice is kept once.
        /// </summary>
        public HashSet<string> PCBVisibleRefDes = new HashSet<string>();
        public HashSet<string> PCBHightlightedRefDes = new HashSet<string>();

        public List<SmartFilterEntry> CurrentFilterList = new List<SmartFilterEntry>();
        public List<SmartFilterEntry> CurrentEnvironmentList = new List<SmartFilterEntry>();
        public WorkingAreaState CurrentWorkingArea = new WorkingAreaState();

        /// <summary>
        /// Hex SHA-256 of the serialized model, set only by Save and Load. It stays empty until one
        /// of them succeeds.
        /// </summary>
        public string modelFingerprint = "";
        public string activeViewName = "";
        public TELLERAConnector()
        {
            CurrentModel = new PCBModel();
            // Both constructors set the shared CAM object and the shared FilePath, so building any
            // other connector points both at that connector's job directory.
            _CAMObject = CAMObject.GetInstance();
            FilePath = CAMFile.GetCurrentDirectory(CAMObject) + "\\" + FileName;
        }
        public TELLERAConnector(string addon)
        {
            CurrentModel = new PCBModel();
            _CAMObject = CAMObject.GetInstance(addon);
            FilePath = CAMFile.GetCurrentDirectory(CAMObject) + "\\" + FileName;
        }

        /*****************************************************************
         * E STABLES THE SOLDER MASK TOP LAYER NUMBER
         * ***************************************************************
         * */
        public int TopSolderMask
        {
            // The layer numbers live inside CurrentModel, so they are saved with it, and they
            // change when Load or SetCurrentModel swaps the model.
            get { return CurrentModel.LayerNumbers.TopSolderMask; }
            set { CurrentModel.LayerNumbers.TopSolderMask = value; }
        }

        /*****************************************************************
         * E STABLES THE SOLDER MASK BOTTOM LAYER NUMBER
         * ***************************************************************
         * */
        public int BottomSolderMask
        {
            get { return CurrentModel.LayerNumbers.BottomSolderMask; }
            set { CurrentModel.LayerNumbers.BottomSolderMask = value; }
        }

        /*****************************************************************
         * E STABLES THE COPPER AND SOLDER PASTE TOP LAYER NUMBER
         * ***************************************************************
         * */
        public int TopCopper
        {
            get { return CurrentModel.LayerNumbers.TopCopperPaste; }
            set { CurrentModel.LayerNumbers.TopCopperPaste = value; }
        }

        /*****************************************************************
         * E STABLES THE COPPER AND SOLDER PASTE BOTTOM LAYER NUMBER
         * ***************************************************************
         * */
        public int BottomCopper
        {
            get { return CurrentModel.LayerNumbers.BottomCopperPaste; }
            set { CurrentModel.LayerNumbers.BottomCopperPaste = value; }
        }
        /*****************************************************************
         * E STABLES THE SILK SCREEN TOP LAYER NUMBER
         * ***************************************************************
         * */
        public int TopSilkScreen
        {
            get { return CurrentModel.LayerNumbers.TopSilkScreen; }
            set { CurrentModel.LayerNumbers.TopSilkScreen = value; }
        }

        /*****************************************************************
         * E STABLES THE SILK SCREEN BOTTOM LAYER NUMBER
         * ***************************************************************
         * */
        public int BottomSilkScreen
        {
            get { return CurrentModel.LayerNumbers.BottomSilkScreen; }
            set { CurrentModel.LayerNumbers.BottomSilkScreen = value; }
        }

        public static double UndiscoveredSpotHeight
        {
            get
            {
                // Goes through Instance, so reading it first creates and loads the connector if
                // needed.
                return Instance.CurrentModel.UNDISCOVERED_SPOT_HEIGHT;
            }
        }
        public static double TextHeight
        {
            get
            {
                // A fixed fifth of the spot height. For example, a spot height of 5 gives a text
                // height of 1.
                return Instance.CurrentModel.UNDISCOVERED_SPOT_HEIGHT * 0.2;
            }
        }


        /*********************************************************************
         * GET INSTANCE (SINGLETON)
         * =================================================================
         * *******************************************************************
         * */
        public static TELLERAConnector GetInstance(string addon = null)
        {
            // The addon name counts only on the call that creates the connector. Later calls get
            // the existing one whatever they pass.
            if (_instance == null)
            {
                lock (_lock)
                {
                    if (_instance == null)
                    {
                        _instance = string.IsNullOrEmpty(addon) ? new TELLERAConnector() : new TELLERAConnector(addon);
                        Load();
                    }
                }
            }
            return _instance;
        }

        /*********************************************************************
         * GUARDA EL MODELO EN DISCO
         * =================================================================
         * TAMBIEN HACE EXPORT DE LAS CAPAS DE COMPONENTES
         * *******************************************************************
         * */
        public void Save()
        {
            // The model is written beside the saved file and takes its place only once whole, so a
            // failed save keeps the prior file; the error goes on to the caller.
            string newFilePath = FilePath + ".new";
            try
            {
                // An empty component dictionary writes nothing: the old file, the fingerprint and
                // the exported layers stay as they were.
                if (this.CurrentModel.SmartComponents.Count > 0)
                {
                    byte[] modelBytes = GetBytesFromSerializeModel(CurrentModel);

                    // Splits the first 32 characters of date into four 8-character slices. A
                    // shorter string makes Substring throw, and the catch then rethrows.
                    string[] strArray = new string[4];
                    for (int i = 0; i < 4; i++)
                        strArray[i] = date.Substring(i * 8, 8);
                    // The AES key is the 32-byte SHA-256 of the four decoded slices joined in the
                    // order 2, 1, 0, 3, so AES runs with a 256-bit key. Load builds the same key
                    // by the same steps.
                    byte[] data = System.Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strArray[2])) + System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strArray[1])) + System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strArray[0])) + System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strArray[3]))));
                    using (Aes aesAlg = Aes.Create())
                    {
                        aesAlg.Key = data;
                        // A new random IV on each save means the same model gives different file
                        // bytes every time.
                        aesAlg.GenerateIV();

                        using (FileStream fs = new FileStream(newFilePath, FileMode.Create))
                        {
                            // The 16-byte IV is written in clear ahead of the ciphertext. Load
                            // reads exactly these 16 bytes back before it decrypts.
                            fs.Write(aesAlg.IV, 0, aesAlg.IV.Length);
                            // Disposing the CryptoStream writes the final padded block. That has
                            // to happen before the file is closed and moved.
                            using (CryptoStream cryptoStream = new CryptoStream(fs, aesAlg.CreateEncryptor(), CryptoStreamMode.Write))
                            {
                                cryptoStream.Write(modelBytes, 0, modelBytes.Length);
                            }
                            fs.Close();
                        }
                    }
                    // File.Replace swaps the new file over an existing one. File.Move is used only
                    // when there is no file yet, because Replace needs a target.
                    if (File.Exists(FilePath))
                        File.Replace(newFilePath, FilePath, null);
                    else
                        File.Move(newFilePath, FilePath);
                    //*Generetes Fingerprint
                    modelFingerprint = GetSha256FromSerializeModel(modelBytes);
                    //Exports components
                    ExportCAMComponents();
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error al guardar datos: " + ex.Message);
                if (File.Exists(newFilePath))
                {
                    File.Delete(newFilePath);
                }
                throw;
            }
        }

        byte[] GetBytesFromSerializeModel(Object model)
        {
            byte[] modelBytes;
            // BinaryFormatter writes the whole object graph, so every object reached from the
            // model must be marked serializable or Serialize throws.
            using (MemoryStream memoryStream = new MemoryStream())
            {
                BinaryFormatter binaryFormatter = new BinaryFormatter();
                binaryFormatter.Serialize(memoryStream, model);
                modelBytes = memoryStream.ToArray();
            }
            return modelBytes;
        }
        //Computes a fingerprint from the model
        public string GetSha256FromSerializeModel(Object model)
        {
            // Serializes the given object first, so it yields the same hex form as the fingerprint
            // that Save stores.
            return GetSha256FromSerializeModel(GetBytesFromSerializeModel(model));
        }
        //Computes a fingerprint from binary serialization
        private string GetSha256FromSerializeModel(byte[] bytes)
        {
            byte[] data = System.Security.Cryptography.SHA256.Create().ComputeHash(bytes);
            // Turns the 32 hash bytes into 64 upper-case hex digits with no dashes.
            return BitConverter.ToString(data).Replace("-", "");
        }


        /*********************************************************************
         * CARGA ARCHIVO DEL DISCO
         * ==================================================
         * ******************************************************************
         * */
        public static void Load()
        {
            try
            {
                // With no file, Load does nothing and the current model stays as it was.
                if (File.Exists(FilePath))
                {
                    string[] strArray = new string[4];
                    for (int i = 0; i < 4; i++)
                        strArray[i] = date.Substring(i * 8, 8);
                    byte[] data = System.Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strArray[2])) + System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strArray[1])) + System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strArray[0])) + System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strArray[3]))));
                    using (FileStream fs = new FileStream(FilePath, FileMode.Open, FileAccess.Read))
                    {
                        byte[] iv = new byte[16];
                        // Takes back the IV that Save put at the start of the file. The rest of
                        // the stream is ciphertext.
                        fs.Read(iv, 0, iv.Length);
                        using (Aes aesAlg = Aes.Create())
                        {
                            aesAlg.Key = data;
                            aesAlg.IV = iv;

                            using (CryptoStream cryptoStream = new CryptoStream(fs, aesAlg.CreateDecryptor(), CryptoStreamMode.Read))
                            {
                                // The binder checks every type named in the stream before the
                                // object is built, so a file that names any other type stops with
                                // SerializationException.
                                PCBModel model = (PCBModel)new BinaryFormatter { Binder = new ModelFileBinder() }.Deserialize(cryptoStream);
                                if (model != null)
                                {
                                    // The loaded model replaces the current one whole, and the
                                    // fingerprint is then computed from the object as loaded.
                                    Instance.CurrentModel = model;
                                    //*Generetes Fingerprint
                                    Instance.modelFingerprint = Instance.GetSha256FromSerializeModel(Instance.CurrentModel);
                                }

                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as a wrong key, corrupt data or a refused type, is only
                // written to the console. The model in place stays as it was.
                Console.WriteLine("Error al cargar datos: " + ex.Message);
            }
        }

        /// <summary>
        /// Lets the model file name only the model's own types and the values and collections
        /// they hold; any other type stops the load.
        /// </summary>
        private sealed class ModelFileBinder : SerializationBinder
        {
            /// <summary>
            /// The only assemblies a type name may resolve from. Any other assembly name resolves
            /// to no assembly, so the type comes back null and is refused.
            /// </summary>
            private static readonly Assembly[] Assemblies = { typeof(object).Assembly, typeof(ObservableCollection<>).Assembly, typeof(HashSet<>).Assembly,
                typeof(PCBModel).Assembly };
            /// <summary>
            /// Open generic definitions the model may use, including the private monitor nested in
            /// ObservableCollection that it serializes with itself.
            /// </summary>
            private static readonly Type[] Collections = { typeof(List<>), typeof(Dictionary<,>), typeof(HashSet<>), typeof(Collection<>),
                typeof(ObservableCollection<>), typeof(ObservableCollection<>).GetNestedType("SimpleMonitor", BindingFlags.NonPublic), typeof(KeyValuePair<,>),
                typeof(Nullable<>) };

            public override Type BindToType(string assemblyName, string typeName)
            {
                // throwOnError is false, so an unknown type gives null here instead of an
                // exception, and the check below turns that into SerializationException.
                Type type = Type.GetType(typeName + ", " + assemblyName, name => Assemblies.FirstOrDefault(a => a.GetName().Name == name.Name), null, false);
                if (type == null || !IsModelType(type))
                    throw new SerializationException("The model file holds a type that is not the model's: " + typeName);
                return type;
            }

            private static bool IsModelType(Type type)
            {
                // An array passes only if its element type passes. For example, int[][] is checked
                // down to int.
                if (type.IsArray)
                    return IsModelType(type.GetElementType());
                // The dictionaries and sets keep their default equality comparers.
                if (type.IsGenericType)
                    return (Collections.Contains(type.GetGenericTypeDefinition()) || type.Assembly == typeof(object).Assembly && type.Name.EndsWith("EqualityComparer`1"))
                        && type.GetGenericArguments().All(IsModelType);
                // Non-generic types pass only from the model's own assembly, as primitives, or as
                // string or decimal. For example, List<int> passes, but List<DateTime> is refused
                // because DateTime is none of these.
                return type.Assembly == typeof(PCBModel).Assembly || type.IsPrimitive || type == typeof(string) || type == typeof(decimal);
            }
        }

        public string GetFilePath()
        {
            return FilePath;
        }

        public PCBModel GetCurrentModel()
        {
            return CurrentModel;
        }
        /// <summary>
        /// Does not touch modelFingerprint, which keeps the value from the last Save or Load.
        /// </summary>
        public void SetCurrentModel(PCBModel model)
        {
            CurrentModel = model;
        }

        public CAMObject GetCAMObject()
        {
            return CAMObject;
        }

        public void ExportCAMComponents()
        {
            try
            {
                string jobDirectory = CAMFile.GetCurrentDirectory(CAMObject);
                // Same path that RestoreCAM2PreviousLoaded reads, so the two must stay in step.
                string filePath = jobDirectory + Path.DirectorySeparatorChar + @"ComponentLayer.bin";
                if (File.Exists(filePath))
                {
                    try
                    {
                        FileAttributes attributes = File.GetAttributes(filePath);
                        // The hidden flag is dropped before the layer save writes over the file,
                        // and it is set again afterwards.
                        if ((attributes & FileAttributes.Hidden) == FileAttributes.Hidden)
                        {
                            // Si el archivo esta oculto, quitamos el atributo de oculto
                            attributes &= ~FileAttributes.Hidden;
                            File.SetAttributes(filePath, attributes);
                        }
                    }
                    catch (Exception) { }
                }
                // Exports both component layers into the one file, passing their numbers as "top,
                // bottom".
                CAMFile.SaveLayer(CAMObject, filePath, GetTopComponentLayerNumber() + ", " + GetBottomComponentLayerNumber());
                if (File.Exists(filePath))
                {
                    try
                    {
                        FileAttributes attributes = File.GetAttributes(filePath);
                        // Each step here swallows its errors, so a failed export leaves no sign to
                        // the caller.
                        File.SetAttributes(filePath, attributes | FileAttributes.Hidden);
                    }
                    catch (Exception) { }
                }

            }
            catch (Exception) { }
        }

        /// <summary>
        /// Puts the component layers back from the file that ExportCAMComponents wrote. All errors
        /// are swallowed.
        /// </summary>
        public void RestoreCAM2PreviousLoaded()
        {
            try
            {
                GetVisibleLayers();
                // Only models that are not ODB++ are restored this way. For ODB++ models nothing
                // changes after the visible layers are read.
                if (!CurrentModel.OdbPP)
                {
                    Layer.Delete(CAMObject, GetTopComponentLayerNumber(), false);
                    Layer.Delete(CAMObject, GetBottomComponentLayerNumber(), false);
                    // Runs after both component layers are deleted, so packages used only by them
                    // can go before the reimport.
                    Tool.RemoveUnusedPackages(CAMObject);
                    string jobDirectory = CAMFile.GetCurrentDirectory(CAMObject);
                    string filePath = jobDirectory + Path.DirectorySeparatorChar + @"ComponentLayer.bin";
                    if (File.Exists(filePath))
                    {
                        // Reimports into the top component layer number. If the file is missing,
                        // the old layers stay deleted.
                        CAMFile.ImportJob(CAMObject, GetTopComponentLayerNumber(), filePath, true);
                    }
                }
            }
            catch (Exception) { }
        }

        public void RebuildIndexAlgorithm()
        {
            // Builds a fresh index from the current component values, replacing any earlier one.
            this.mpnIndex = new DynamicComponentIndex(null);
            this.mpnIndex.BuildIndex(this.CurrentModel.SmartComponents.Values);
        }

        public IReadOnlyList<SmartComponent> GetSmartComponentsByMpn(string mpn)
        {
            // Throws NullReferenceException if RebuildIndexAlgorithm has not run yet.
            return this.mpnIndex.GetByPartNo(mpn);
        }

        public List<string> GetAllManufacturerPartNo()
        {
            if (this.CurrentModel.SmartComponents == null)
                throw new ArgumentNullException(nameof(this.CurrentModel.SmartComponents));
            // A component without a BOM element gives null, and Distinct keeps one null. Case is
            // ignored: "ab1" and "AB1" give only "ab1", the first one seen.
            return this.CurrentModel.SmartComponents.Values
                       .Select(sc => sc.BomElement?.Internal_PN)
                       .Distinct(StringComparer.OrdinalIgnoreCase)
                       .ToList();
        }

        public List<string> GetAllKnownManufacturerPartNo()
        {
            if (this.CurrentModel.SmartComponents == null)
                throw new ArgumentNullException(nameof(this.CurrentModel.SmartComponents));
            // Keeps only components whose BOM has a manufacturer part number that is not blank,
            // but returns their internal part numbers.
            return this.CurrentModel.SmartComponents.Values
                       .Where(sc => !string.IsNullOrWhiteSpace(sc.BomElement?.ManufacturerPartNo))
                       .Select(sc => sc.BomElement?.Internal_PN)
                       .Distinct(StringComparer.OrdinalIgnoreCase)
                       .ToList();
        }

        public List<SmartView> GetTemplateViewList()
        {
            // Hands back the shared list itself, so a caller that changes it changes it for
            // everyone.
            return TELLERAConnector.GlobalTemplatesSV;
        }

        public void AddSmartComponent(SmartComponent sComponent)
        {
            // The data item is built even when neither collection ends up taking it.
            PCBDataItem dataItem = PCBDataItem.BuildFromSmartComponent(sComponent);
            // Keyed by reference designator. A second component with the same designator is
            // ignored, and the first one stays.
            if (!CurrentModel.SmartComponents.ContainsKey(sComponent.ReferenceDesignator))
            {
                CurrentModel.SmartComponents.Add(sComponent.ReferenceDesignator, sComponent);
            }
            // The working area gets an item only if none with this designator is there yet, which
            // keeps it in step with the dictionary.
            if (CurrentWorkingArea.ListComponents.Where(x => x.ReferenceDesignator == sComponent.ReferenceDesignator).ToList().Count() == 0)
            { CurrentWorkingArea.ListComponents.Add(dataItem); }
        }

        public void RemoveSmartComponent(string refdes)
        {
            if (CurrentModel.SmartComponents.ContainsKey(refdes))
            {
                CurrentModel.SmartComponents.Remove(refdes);
                // Expects the working area to hold a matching item. First throws
                // InvalidOperationException if none is there.
                PCBDataItem dataItem = CurrentWorkingArea.ListComponents.First(i => i.ReferenceDesignator == refdes);
                CurrentWorkingArea.ListComponents.Remove(dataItem);
            }
        }

        public void ClearAllMemoryData()
        {
            // Clears the BOM data and components first, then resets the panel to one board of 1 by
            // 1 with no offset, no area and empty units.
            ClearBOMAdminData();
            ClearSmartComponents();
            CurrentModel.OriginalLayerList.Clear();
            CurrentModel.ExcludedThtPads.Clear();
            CurrentModel.ProjectSmartViews.Clear();
            //from PCBModel
            CurrentModel.SinglePcbArea = null;
            CurrentModel.Rows = 1;
            CurrentModel.Cols = 1;
            CurrentModel.OffsetX = 0;
            CurrentModel.OffsetY = 0;
            CurrentModel.Panelized = false;
            CurrentModel.Units = "";
            RestartLayerInformation();
        }

        public void ClearBOMAdminData()
        {
            //from PCBModel
            CurrentModel.BOMAdminQuoteID = 0;
            CurrentModel.GetComponentResponse = "";
            CurrentModel.GetNewQuoteBody = "";
        }

        /// <summary>
        /// Clears both collections together so the dictionary and the working-area list stay in
        /// step.
        /// </summary>
        public void ClearSmartComponents()
        {
            CurrentModel.SmartComponents.Clear();
            CurrentWorkingArea.ListComponents.Clear();
        }

        public void AddVisibleComponent(PCBDataItem dataItem)
        {
            CurrentWorkingArea.VisibleComponents.Add(dataItem);
            // One data item can name several designators. Utility.GetIndividualRefDes splits them
            // so each can be looked up on its own.
            this.PCBVisibleRefDes.UnionWith(Utility.GetIndividualRefDes(dataItem.ReferenceDesignator));
        }

        public void ClearVisibleComponents()
        {
            CurrentWorkingArea.VisibleComponents.Clear();
            this.PCBVisibleRefDes.Clear();
        }

        public void AddHighlightedComponent(PCBDataItem dataItem)
        {
            CurrentWorkingArea.HighlightedComponents.Add(dataItem);
            this.PCBHightlightedRefDes.UnionWith(Utility.GetIndividualRefDes(dataItem.ReferenceDesignator));
        }

        public void ClearHighlightedComponents()
        {
            CurrentWorkingArea.HighlightedComponents.Clear();
            this.PCBHightlightedRefDes.Clear();
        }

        public void AddLayerList(LayerStruct layer)
        {
            CurrentWorkingArea.LayerList.Add(layer);
        }

        public void ClearLayerList()
        {
            CurrentWorkingArea.LayerList.Clear();
        }

        /// <summary>
        /// Identifies footprints that are not matching with those in memory (not identified). Creates a layer with Cyan color that contains pads which are not identified.
        /// La funcion GetPadComponentLayer ajusta la capa de componentes al side que se le proporciona, 1 top -1 bottom, y este valor se utiliza para identificar
        /// si existen pads dentro del job que no fueron identificados, lo cual se resalta con el color cyan para que el operador se de cuenta.
        /// </summary>
        /// <param name="sideLayer"></param>
        public void ShowCyanUnidentifiedPads(int sideLayer)
        {
            // sideLayer is 1 for top and -1 for bottom. Any other value gives highlight layer
            // number 0.
            int sm_layer = GetPadComponentLayer(sideLayer);
            int hlayerNumber = sideLayer == 1 ? GetTopHighlightedLayerNumber() : sideLayer == -1 ? GetBottomHighlightedLayerNumber() : 0;
            int padLayerNumber = GetHighlightedPadLayerNumber();
            int current_layer_number = Layer.GetCurrent(CAMObject);

            if (sm_layer > 0)
            {
                bool isVisible = Layer.IsVisible(CAMObject, sm_layer);
                try
                {
                    // The pad layer from a previous run is deleted first, so the copy below starts
                    // empty.
                    Layer.Delete(CAMObject, padLayerNumber, false);
                    Layer.SetVisibility(CAMObject, sm_layer, true);
                    Layer.SetCurrent(CAMObject, sm_layer);
                    // Traces and polygons are hidden while the whole layer is selected, so only
                    // pads are copied to the pad layer, and they are shown again right after.
                    Display.SetTracesVisibility(CAMObject, false);
                    Display.SetPolygonsVisibility(CAMObject, false);
                    Selection.SelectLayer(CAMObject, sm_layer, "New");
                    Tool.ReplicateSelected(CAMObject, padLayerNumber);
                    Display.SetTracesVisibility(CAMObject, true);
                    Display.SetPolygonsVisibility(CAMObject, true);
                    Selection.Clear(CAMObject);
                    Layer.SetVisibility(CAMObject, padLayerNumber, true);
                    Layer.SetCurrent(CAMObject, padLayerNumber);
                    // Pads of components already placed on this side are selected on the copy and
                    // deleted. What remains are the pads that no component claims.
                    List<SmartComponent> sLayerList = CurrentModel.SmartComponents.Values.Where(x => x.PnpElement.ISide == sideLayer && x.IsCAMComponent).ToList();

                    SelectPadComponentsFromCurrentLayer(sLayerList, false);
                    Selection.DeleteSelected(CAMObject);
                    //Eliminacion de los pads excluidos
                    List<PCBElementLocation> excludedPads = CurrentModel.ExcludedThtPads.Where(x => x.LayerNumber == sm_layer).ToList();
                    // Each excluded through-hole pad on this layer is added to the selection at
                    // its stored point. All of them are then deleted in one step.
                    foreach (PCBElementLocation pad in excludedPads)
                    {
                        Selection.SelectClosest(CAMObject, "Add",
                                            Utility.ConvertString2Double(pad.X),
                                            Utility.ConvertString2Double(pad.Y),
                                            false, false, CurrentModel.Units);
                    }
                    Selection.DeleteSelected(CAMObject);
                    //Si se ha definido una mesa de panel se eliminan los pads que no hacen match con la mesa
                    if (CurrentModel.SinglePcbArea != null && CurrentModel.SinglePcbArea.Width != 0 && CurrentModel.SinglePcbArea.Height != 0)
                    {
                        string previous = GetVisibleLayers();
                        Layer.MakeOnlyVisible(CAMObject, padLayerNumber.ToString());
                        Selection.SelectByIntersectionRegion(CAMObject, padLayerNumber,
                                                         (double)CurrentModel.SinglePcbArea.X,
                                                         (double)CurrentModel.SinglePcbArea.Y,
                                                         (double)(CurrentModel.SinglePcbArea.X + CurrentModel.SinglePcbArea.Width),
                                                         (double)(CurrentModel.SinglePcbArea.Y + CurrentModel.SinglePcbArea.Height),
                                                         CurrentModel.Units);
                        Selection.InvertSelection(CAMObject);
                        Selection.DeleteSelected(CAMObject);
                        // Puts back the visible layer set saved just before the pad layer was
                        // shown alone.
                        Layer.MakeOnlyVisible(CAMObject, previous);
                    }
                    Layer.SetColor(CAMObject, padLayerNumber, (int)Layer.Color.Cyan);
                    Layer.SetName(CAMObject, padLayerNumber, "Pads Pending Identification");
                    Layer.SetTypeName(CAMObject, padLayerNumber, "NFL");
                    // The source pad layer is hidden again only if it was hidden before, and the
                    // side's highlight layer is hidden so the cyan pads stand out.
                    if (!isVisible)
                    {
                        Layer.SetVisibility(CAMObject, sm_layer, false);
                    }
                    Layer.SetVisibility(CAMObject, hlayerNumber, false);
                    Layer.SetVisibility(CAMObject, padLayerNumber, true);
                }
                catch (Exception ex)
                {
                    // Eliminar la capa si hay problemas y devolverla a valores anteriores al proceso
                    Layer.Delete(CAMObject, padLayerNumber, true);
                    Layer.SetVisibility(CAMObject, padLayerNumber, false);
                    Layer.SetCurrent(CAMObject, current_layer_number);
                    Layer.SetVisibility(CAMObject, sm_layer, isVisible);
                    Console.Write(ex.Message);
                }
            }
        }
        /// <summary>
        /// Works like ShowCyanUnidentifiedPads but copies only this component's pads, names the
        /// layer after its designator and ends by zooming to it.
        /// </summary>
        public void ShowCyanSmartComponentPads(SmartComponent component)
        {
            int sm_layer = GetPadComponentLayer(component.PnpElement.ISide);
            int padLayerNumber = GetHighlightedPadLayerNumber();
            int current_layer_number = Layer.GetCurrent(CAMObject);

            if (sm_layer > 0)
            {
                bool isVisible = Layer.IsVisible(CAMObject, sm_layer);
                try
                {
                    Layer.Delete(CAMObject, padLayerNumber, false);
                    Layer.SetVisibility(CAMObject, sm_layer, true);
                    Layer.SetCurrent(CAMObject, sm_layer);
                    Display.SetTracesVisibility(CAMObject, false);
                    Display.SetPolygonsVisibility(CAMObject, false);
                    // The selection is cleared first so the copy holds only the pads
                    // SelectPadComponentsFromCurrentLayer picks for this component.
                    Selection.Clear(CAMObject);
                    SelectPadComponentsFromCurrentLayer(new List<SmartComponent>() { component }, false);
                    Tool.ReplicateSelected(CAMObject, padLayerNumber);
                    Display.SetTracesVisibility(CAMObject, true);
                    Display.SetPolygonsVisibility(CAMObject, true);
                    Layer.SetVisibility(CAMObject, padLayerNumber, true);
                    Layer.SetColor(CAMObject, padLayerNumber, (int)Layer.Color.Cyan);
                    Layer.SetName(CAMObject, padLayerNumber, component.ReferenceDesignator + " Pads");
                    Layer.SetTypeName(CAMObject, padLayerNumber, "NFL");
                    Layer.SetCurrent(CAMObject, padLayerNumber);
                    if (!isVisible)
                    {
                        Layer.SetVisibility(CAMObject, sm_layer, false);
                    }
                    Selection.Clear(CAMObject);
                    ZoomOnComponent(component);
                }
                catch (Exception ex)
                {
                    // Eliminar la capa si hay problemas y devolverla a valores anteriores al proceso
                    Layer.Delete(CAMObject, padLayerNumber, true);
                    Layer.SetVisibility(CAMObject, padLayerNumber, false);
                    Layer.SetCurrent(CAMObject, current_layer_number);
                    Layer.SetVisibility(CAMObject, sm_layer, isVisible);
                    Console.Write(ex.Message);
                }
            }
        }

        public void CancelHighlightPads(string refdes)
        {
            // The indexer throws KeyNotFoundException for an unknown designator. ISide 1 picks the
            // top highlight layer, and any other value picks the bottom one.
            SmartComponent component = CurrentModel.SmartComponents[refdes];
            int t_hLayerNumber = GetTopHighlightedLayerNumber();
            int b_hLayerNumber = GetBottomHighlightedLayerNumber();
            int hlayerNumber = component.PnpElement.ISide == 1 ? t_hLayerNumber : b_hLayerNumber;
            int padLayerNumber = GetHighlightedPadLayerNumber();
            Layer.Delete(CAMObject, padLayerNumber, true);
            Layer.SetVisibility(CAMObject, padLayerNumber, false);
            Layer.SetVisibility(CAMObject, hlayerNumber, true);
        }

        public void CancelFootprintIdentification()
        {
            int t_hLayerNumber = GetTopHighlightedLayerNumber();
            int b_hLayerNumber = GetBottomHighlightedLayerNumber();
            int padLayerNumber = GetHighlightedPadLayerNumber();

            // Removes the pad layer and both highlight layers, then clears the highlighted
            // components and shows the unidentified layers again.
            Layer.Delete(CAMObject, padLayerNumber, true);
            Layer.SetVisibility(CAMObject, padLayerNumber, false);

            Layer.Delete(CAMObject, t_hLayerNumber, false);
            Layer.SetVisibility(CAMObject, t_hLayerNumber, false);

            Layer.Delete(CAMObject, b_hLayerNumber, false);
            Layer.SetVisibility(CAMObject, b_hLayerNumber, false);

            ClearHighlightedComponents();
            ShowLayersBySide(PCBLayer.Side.Unknown); //Mostrara todas las capas que no son identificadas
            NoHighlightedComponent();
            AdjustZoomToPCB(false);

            Selection.DisableSelectionTool(CAMObject);
        }

        /// <summary>
        /// Update view with a component that's selected in the treeview
        /// </summary>
        /// <param name="component"></param>
        public void ZoomOnComponent(SmartComponent component)
        {
            // A component with side 0 is only centred, with no zoom.
            if (component.PnpElement.ISide != 0)
            {
                int padLayerNumber = GetPadComponentLayer(component.PnpElement.ISide);
                if (padLayerNumber > 0)
                {
                    int current_layer_number = Layer.GetCurrent(CAMObject);
                    bool isVisible = Layer.IsVisible(CAMObject, padLayerNumber);
                    if (!isVisible)
                    {
                        Layer.SetVisibility(CAMObject, padLayerNumber, true);
                    }
                    Layer.SetCurrent(CAMObject, padLayerNumber);
                    // Selects the pad nearest the component's first location on that side's pad
                    // layer, so its bounds can size the zoom.
                    Selection.SelectClosest(CAMObject, "New", component.FirstLocation.D_LocationX, component.FirstLocation.D_LocationY, false, false, CurrentModel.Units);
                    if (Selection.HasSomethingSelected(CAMObject))
                    {
                        Selection.SelectionProperties properties = Selection.ExtractPropertiesFromSelected(CAMObject, CurrentModel.Units);
                        Selection.Clear(CAMObject);
                        // The pad layer's visibility and the current layer are put back once the
                        // bounds are read.
                        if (!isVisible)
                        {
                            Layer.SetVisibility(CAMObject, padLayerNumber, false);
                        }
                        Layer.SetCurrent(CAMObject, current_layer_number);

                        // The zoom box is centred on the location and reaches to the farther
                        // selection edge on each axis. For X=10 with X1=8 and X2=13, the deltas
                        // are 2 and 3, so X runs from 7 to 13.
                        double X_delta_1 = Math.Abs(Utility.ConvertString2Double(properties.X1) - component.FirstLocation.D_LocationX);
                        double X_delta_2 = Math.Abs(Utility.ConvertString2Double(properties.X2) - component.FirstLocation.D_LocationX);
                        double X_delta = X_delta_1 > X_delta_2 ? X_delta_1 : X_delta_2;
                        double Y_delta_1 = Math.Abs(Utility.ConvertString2Double(properties.Y1) - component.FirstLocation.D_LocationY);
                        double Y_delta_2 = Math.Abs(Utility.ConvertString2Double(properties.Y2) - component.FirstLocation.D_LocationY);
                        double Y_delta = Y_delta_1 > Y_delta_2 ? Y_delta_1 : Y_delta_2;
                        Display.ZoomOnRegion(CAMObject,
                                            component.FirstLocation.D_LocationX - X_delta,
                                            component.FirstLocation.D_LocationY - Y_delta,
                                            component.FirstLocation.D_LocationX + X_delta,
                                            component.FirstLocation.D_LocationY + Y_delta, CurrentModel.Units);
                    }
                    else
                    {
                        // When no pad was found near the location, the view is only centred on the
                        // component.
                        Display.SetViewCenter(CAMObject, component.FirstLocation.X, component.FirstLocation.Y, CurrentModel.Units);
                    }
                }
                else
                {
                    Display.SetViewCenter(CAMObject, component.FirstLocation.X, component.FirstLocation.Y, CurrentModel.Units);
                }
            }
            else
            {
                Display.SetViewCenter(CAMObject, component.FirstLocation.X, component.FirstLocation.Y, CurrentModel.Units);
            }
        }
    }//End class
}//End namespace
