/*
 * Runs the add-on for one job file. It loads the job, then drives one TELLERAConnector through a
 * fixed sequence and prints what each step leaves behind: it places three parts and rebuilds the
 * index, sets up the layers, lists the components, highlights and zooms on one part, processes the
 * pads, and saves. Every step after the first reads or changes the connector's current model,
 * which the three AddSmartComponent calls fill. Part builds each of those parts from BOM and
 * pick-and-place fields, which are held as strings.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using CAMIntegration;
using TELLERAConnectorLibrary;
using TELLERAFileSystem;

namespace AddOn
{
    /// <summary>
    /// The add-on's part, at its shortest: started by the host with a job, it joins the connector
    /// to the host, places a few components, sets up the helper layers, highlights and zooms on
    /// one, finds the parts' pads and makes them smart, saves the model and prints what the
    /// connector computed.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            // Only exactly one argument, the path of the job file, is accepted. Any other count
            // prints the usage line and ends with exit code 2 instead of 0.
            if (args.Length != 1)
            {
                Console.Error.WriteLine("usage: AddOn.exe <job file>");
                return 2;
            }

            // The host opens the job before it starts an add-on; the connector then keeps its
            // model file in the job's folder.
            CAMFile.LoadJob(CAMObject.GetInstance("PCBNavigator"), Path.GetFullPath(args[0]));
            // The connector is taken by the same name, PCBNavigator, as the CAM object that the
            // job was just loaded into.
            TELLERAConnector connector = TELLERAConnector.GetInstance("PCBNavigator");
            CAMObject cam = connector.GetCAMObject();
            Console.WriteLine("Job: " + CAMFile.GetJobName(cam) + " in " + CAMFile.GetCurrentDirectory(cam));

            connector.GetCurrentModel().UNDISCOVERED_SPOT_HEIGHT = 10;
            connector.AddSmartComponent(Part("R1", "RES-10K-0603", "Top", 500, 500));
            connector.AddSmartComponent(Part("C1", "CAP-100N-0603", "Top", 1000, 800));
            connector.AddSmartComponent(Part("U1", "IC-SOIC8", "Bottom", 1500, 1000));
            connector.RebuildIndexAlgorithm();

            connector.SetUpLayers(true);
            PCBLayer n = connector.GetCurrentModel().LayerNumbers;
            Console.WriteLine("Board layers: top mask {0}, bottom mask {1}, top copper {2}, bottom copper {3}, top silk {4}, outline {5}",
                n.TopSolderMask, n.BottomSolderMask, n.TopCopperPaste, n.BottomCopperPaste, n.TopSilkScreen, n.BorderOutline);
            Console.WriteLine("Helper layers: components {0}/{1}, visible {2}/{3}, highlight {4}/{5}, view description {6}/{7}, pads {8}",
                n.TopComponent, n.BottomComponent, n.TopVisible, n.BottomVisible, n.TopHighlight, n.BottomHighlight,
                n.ViewDescriptionBg, n.ViewDescriptionText, n.HighlightedPad);

            connector.ShowMasterPCBSpotLocation();
            // The component rows printed next are read from CurrentWorkingArea only after
            // UpdateDataItems(0) has run.
            connector.UpdateDataItems(0);
            foreach (PCBDataItem row in connector.CurrentWorkingArea.ListComponents)
                Console.WriteLine("Component {0}: {1}, {2}, {3}", row.ReferenceDesignator, row.ManufacturerPartNumber, row.PCBSide, row.Identified);

            // C1 comes from the second Part call above. It is added as a highlighted row and also
            // made the single highlighted component before the zoom is fitted to that single
            // selection.
            SmartComponent c1 = connector.GetCurrentModel().SmartComponents["C1"];
            connector.AddHighlightedComponent(PCBDataItem.BuildFromSmartComponent(c1));
            connector.SingleHighlightedComponent(c1);
            connector.AdjustZoomToSingleSelectedComponent();
            // The element count is read from the top highlight layer because C1 was placed on the
            // Top side.
            Console.WriteLine("Highlighted: " + string.Join(", ", connector.PCBHightlightedRefDes) +
                              " (" + Layer.GetElementCount(cam, n.TopHighlight) + " elements on layer " + n.TopHighlight + ")");
            Console.WriteLine("Zoom " + Display.GetZoom(cam) + " at " + string.Join(", ", Display.GetViewCenter(cam, connector.GetCurrentModel().Units)) +
                              " " + connector.GetCurrentModel().Units);
            // Among the three parts, only C1 carries CAP-100N-0603, so the search should list one
            // designator.
            Console.WriteLine("Part number CAP-100N-0603: " + string.Join(", ", connector.GetSmartComponentsByMpn("CAP-100N-0603").Select(sc => sc.ReferenceDesignator)));

            // Pads found under each part (BOM size around its placement) and the parts made smart.
            connector.ProcessComponents(new HashSet<string>(connector.GetAllManufacturerPartNo()), false);
            // Each pad is printed as its center point, and ", smart" is added only when
            // IsCAMComponent is true for that part.
            foreach (SmartComponent sc in connector.GetCurrentModel().SmartComponents.Values)
                Console.WriteLine("Pads of {0}: {1}{2}", sc.ReferenceDesignator, string.Join(" ", sc.AllPads.Select(p => "(" + p.centerX + ", " + p.centerY + ")")),
                                  sc.IsCAMComponent ? ", smart" : "");

            connector.Save();
            // The last value compares the stored modelFingerprint with GetSha256FromSerializeModel
            // of the current model, and prints True or False.
            Console.WriteLine("Model saved to " + connector.GetFilePath() + " with " + connector.GetCurrentModel().SmartComponents.Count +
                              " components; its fingerprint is the model's: " + (connector.modelFingerprint == connector.GetSha256FromSerializeModel(connector.GetCurrentModel())));
            return 0;
        }

        /// <summary>
        /// Copies the reference designator into the component, the BOM record and the placement
        /// record. It uses the part number both as the manufacturer number and as the internal
        /// number, and gives every part the same 120 and 80 size strings. The coordinates are
        /// written with the invariant culture, so the decimal separator is always a dot: x 1500
        /// gives "1500", and 1500.5 would give "1500.5".
        /// </summary>
        private static SmartComponent Part(string refdes, string partNumber, string side, double x, double y)
        {
            var sc = new SmartComponent { ReferenceDesignator = refdes };
            sc.BomElement.ReferenceDesignator = refdes;
            sc.BomElement.ManufacturerPartNo = partNumber;
            sc.BomElement.Internal_PN = partNumber;
            sc.BomElement.Width = "120";
            sc.BomElement.Lenght = "80";
            sc.PnpElement.ReferenceDesignator = refdes;
            sc.PnpElement.Side = side;
            sc.PnpElement.LocationX = x.ToString(CultureInfo.InvariantCulture);
            sc.PnpElement.LocationY = y.ToString(CultureInfo.InvariantCulture);
            // The single location reuses the placement's coordinate strings, so both records hold
            // equal values.
            sc.Locations.Add(new PCBElementLocation { X = sc.PnpElement.LocationX, Y = sc.PnpElement.LocationY });
            return sc;
        }
    }
}
