/*
 * Connects to the CAM product that launched the current process and keeps one shared handle to its
 * automation object. GetInstance stores the requesting addon in a static field and then runs the
 * private constructor. The constructor asks CAMProductProvider for the parent process, matches its
 * name against CAMConstants and creates the matching ToolClass into CAM. If construction throws,
 * Instance stays null and the next GetInstance call tries again.
 */
using System;

namespace CAMServer
{
    public class CAMAttach
    {
        public static CAMAttach Instance = null;
        public object CAM;
        /// <summary>
        /// Set by GetInstance just before construction; the constructor passes it on so only
        /// products allowed for that addon are accepted.
        /// </summary>
        private static Addon AddonCaller;

        private ParentProcessInfo _CAMProduct;
        private TeldeVan.COMConnect.AccessCAM AC;

        public string CAMProductName
        {
            get { return _CAMProduct.ParentProcessName; }
        }

        public int ProcessID
        {
            get { return _CAMProduct.ParentProcessId; }
        }

        private CAMAttach()
        {
            CAM = null;
            _CAMProduct = null;
            AC = null;
            string product = "";

            AC = new TeldeVan.COMConnect.AccessCAM();
            try
            {
                _CAMProduct = CAMProductProvider.GetCamProductProcessInfo(AddonCaller);
                var camProduct = CAMProductName;

                // Static Equals on the string and the object-typed constant compares by value, so
                // the match is exact and case-sensitive.
                if (Equals(camProduct, CAMConstants.ViewMate))
                {
                    // Each label is set before its tool object is created, so a failing creation
                    // reaches the catch below as CamProductNotFoundException with this label.
                    product = "ViewMate";
                    CAM = new ViewMate.ToolClass();
                }
                else if (Equals(camProduct, CAMConstants.ViewMatePro))
                {
                    product = "ViewMate Pro";
                    CAM = new ViewMatePro.ToolClass();
                }
                else if (Equals(camProduct, CAMConstants.ViewMateDeluxe) || Equals(camProduct, CAMConstants.ViewMateEssentials))
                {
                    product = "ViewMate Essentials";
                    CAM = new ViewMateDeluxe.ToolClass();
                }
                else if (Equals(camProduct, CAMConstants.ViewMateProfessional))
                {
                    // One process name covers both builds; the detected host architecture picks
                    // the 32- or 64-bit tool class.
                    if (_CAMProduct.ParentProcessArch == ProcessArch.x32)
                    {
                        product = "ViewMate Professional";
                        CAM = new ViewMateProfessional.ToolClass();
                    }
                    else
                    {
                        product = "ViewMate Professional 64";
                        CAM = new ViewMateProfessional64.ToolClass();
                        // Renamed so CAMProductName tells this build apart from the 32-bit one.
                        _CAMProduct.ParentProcessName = "ViewMateProfessional64";
                    }
                }
                else if (Equals(camProduct, CAMConstants.CAMMasterDesigner))
                {
                    product = "CAMMaster Designer";
                    CAM = new CAMMasterDesigner.ToolClass();
                    _CAMProduct.ParentProcessName = "CAMMasterDesigner";
                }
                else if (Equals(camProduct, CAMConstants.CAMMaster))
                {
                    product = "CAMMaster";
                    CAM = new CAMMaster.ToolClass();
                }
                else if (Equals(camProduct, CAMConstants.CAMMaster64))
                {
                    product = "CAMMaster 64";
                    CAM = new CAMMaster64.ToolClass();
                }
                else
                {
                    throw new Exception("CAMProduct is not started or is not valid");
                }
            }
            catch (Exception)
            {
                // Every failure in the try lands here, including the throw above; an empty label
                // means no product matched, so only a generic message is raised.
                if (!string.IsNullOrEmpty(product))
                {
                    throw new CamProductNotFoundException(product);
                }
                else
                {
                    throw new Exception("CAMProduct is not started or is not valid");
                }
            }
        }

        /// <summary>
        /// Get CAMAttach instance if it is already created. Otherwise it creates the instance automatically
        /// </summary>
        /// <param name="addonExecuted">The addon requesting the attach (needed to decide which CAM products may be attached)</param>
        public static CAMAttach GetInstance(Addon addonExecuted)
        {
            // Only the first successful call's addon counts; later calls return the existing
            // instance whatever addon they pass.
            if (Instance == null)
            {
                AddonCaller = addonExecuted;
                Instance = new CAMAttach();
            }
            return Instance;
        }
    }
}
