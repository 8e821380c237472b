/*
 * Holds the process names of the supported CAM products and which of them each Addon may attach
 * to. CAMAttach compares the host's process name against the single names to choose a tool class,
 * and CAMProductProvider checks the parent process name against the addon's list before accepting
 * it. Both lookups are exact, case-sensitive string comparisons.
 */
using System.Collections.Generic;

namespace CAMServer
{
    public static class CAMConstants
    {
        /// <summary>
        /// Each name is a string typed as object; CAMAttach compares it with static Equals, which
        /// uses string value equality, and the addon table casts each back to string.
        /// </summary>
        public static readonly object ViewMate = "ViewMate";
        public static readonly object ViewMatePro = "ViewMatePro";
        /// <summary>
        /// Deluxe and Essentials are separate process names, but CAMAttach handles both alike and
        /// loads the Deluxe tool class for either.
        /// </summary>
        public static readonly object ViewMateDeluxe = "ViewMateDlx";
        public static readonly object ViewMateEssentials = "ViewMateEssentials";
        public static readonly object ViewMateProfessional = "ViewMateProfessional";
        /// <summary>
        /// The abbreviated process name matches here; after attaching, CAMAttach replaces the
        /// reported name with "CAMMasterDesigner", so CAMProductName no longer equals this value.
        /// </summary>
        public static readonly object CAMMasterDesigner = "CAMMasterDsg";
        public static readonly object CAMMaster = "CAMMaster";
        /// <summary>
        /// Chosen by process name alone, with no architecture check like the one
        /// ViewMateProfessional gets. In the table below, PCBNavigator and SmartDFM allow only
        /// Essentials and Professional, and TELLERAMagician leaves out plain ViewMate.
        /// </summary>
        public static readonly object CAMMaster64 = "CAMMaster64";

        /// <summary>
        /// It defines which addon is supported by every single CAM product
        /// </summary>
        internal static readonly Dictionary<Addon, string[]> AvailableProductsByAddon = new Dictionary<Addon, string[]>(){
            { Addon.PCBNavigator, new string[]{(string)ViewMateEssentials, (string)ViewMateProfessional} },
            { Addon.TELLERAMagician, new string[]{(string)ViewMatePro, (string)ViewMateDeluxe, (string)ViewMateEssentials, (string)ViewMateProfessional,
                                    (string)CAMMasterDesigner, (string)CAMMaster, (string)CAMMaster64} },
            { Addon.LayerOrganizer, new string[]{(string)ViewMate, (string)ViewMatePro, (string)ViewMateDeluxe, (string)ViewMateEssentials, (string)ViewMateProfessional,
                                        (string)CAMMasterDesigner, (string)CAMMaster, (string)CAMMaster64} },
            { Addon.DFMReportViewer, new string[]{(string)ViewMate, (string)ViewMatePro, (string)ViewMateDeluxe, (string)ViewMateEssentials, (string)ViewMateProfessional,
                                        (string)CAMMasterDesigner, (string)CAMMaster, (string)CAMMaster64} },
            { Addon.ViewMateCommunicator, new string[]{(string)ViewMate, (string)ViewMatePro, (string)ViewMateDeluxe, (string)ViewMateEssentials, (string)ViewMateProfessional,
                                             (string)CAMMasterDesigner, (string)CAMMaster, (string)CAMMaster64} },
            { Addon.QuickDFMWizard, new string[]{(string)ViewMate, (string)ViewMatePro, (string)ViewMateDeluxe, (string)ViewMateEssentials, (string)ViewMateProfessional,
                                        (string)CAMMasterDesigner, (string)CAMMaster, (string)CAMMaster64} },
            { Addon.SmartDFM, new string[]{(string)ViewMateEssentials, (string)ViewMateProfessional} },
            { Addon.AIPrompt, new string[]{(string)ViewMate, (string)ViewMatePro, (string)ViewMateDeluxe, (string)ViewMateEssentials, (string)ViewMateProfessional,
                                        (string)CAMMasterDesigner, (string)CAMMaster, (string)CAMMaster64} }
        };
    }
}
