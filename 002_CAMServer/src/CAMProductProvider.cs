using System;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;

namespace CAMServer
{
    public enum ProcessArch
    {
        x32,
        x64
    }

    public enum Addon
    {
        PCBNavigator,
        TELLERAMagician,
        LayerOrganizer,
        DFMReportViewer,
        ViewMateCommunicator,
        QuickDFMWizard,
        SmartDFM,
        AIPrompt
    }

    public class ParentProcessInfo
    {
        private int _ParentProcessId;
        private string _ParentProcessName;
        private ProcessArch _ParentProcessArch;

        public int ParentProcessId
        {
            get { return _ParentProcessId; }
            set { _ParentProcessId = value; }
        }

        public string ParentProcessName
        {
            get { return _ParentProcessName; }
            set { _ParentProcessName = value; }
        }

        public ProcessArch ParentProcessArch
        {
            get { return _ParentProcessArch; }
            set { _ParentProcessArch = value; }
        }
    }

    public class CAMProductProvider
    {
        /// <summary>
        /// Field order and pointer size must match the native PROCESS_BASIC_INFORMATION, because
        /// the size is passed in and the native call fills the struct in place.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct PROCESS_BASIC_INFORMATION
        {
            public IntPtr Reserved1;
            public IntPtr PebBaseAddress;
            public IntPtr Reserved2_0;
            public IntPtr Reserved2_1;
            public IntPtr UniqueProcessId;
            public IntPtr InheritedFromUniqueProcessId;
        }

        [DllImport("ntdll.dll")]
        private static extern int NtQueryInformationProcess(
            IntPtr processHandle,
            int processInformationClass,
            ref PROCESS_BASIC_INFORMATION processInformation,
            int processInformationLength,
            ref int returnLength);

        /// <summary>
        /// Enumerates all top-level windows
        /// </summary>
        /// <param name="lpEnumFunc">EnumWindowsProc Pointer</param>
        /// <param name="lParam">LPARAM (pointer-sized int)</param>
        [DllImport("user32.dll")]
        private static extern bool EnumWindows(EnumWindowsProc lpEnumFunc, IntPtr lParam);

        /// <summary>
        /// Retrieves the process identifier (PID) of the process that created the specified window.
        /// </summary>
        /// <param name="hWnd">Top level window handle</param>
        /// <param name="lpdwProcessId">Receives process identifier (PID)</param>
        [DllImport("user32.dll")]
        private static extern int GetWindowThreadProcessId(IntPtr hWnd, ref int lpdwProcessId);

        // Checks if a top level window is visible
        [DllImport("user32.dll")]
        private static extern bool IsWindowVisible(IntPtr hWnd);

        /// <summary>
        /// The result is valid only when the call returns true; on failure, isWow64 keeps its
        /// initial false.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        private static extern bool IsWow64Process(IntPtr hProcess, ref bool Wow64Process);

        // Modern API (Windows 10+ supports ARM64)
        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool IsWow64Process2(
            IntPtr hProcess,
            out ushort pProcessMachine,
            out ushort pNativeMachine);

        // Architectures we recognize (uint16)
        private const ushort IMAGE_FILE_MACHINE_I386 = 0x014C; // 332  -> x86
        private const ushort IMAGE_FILE_MACHINE_AMD64 = 0x8664; // 34404  -> x64
        private const ushort IMAGE_FILE_MACHINE_ARM64 = 0xAA64; // 43620  -> ARM64 (native)

        /// <summary>
        /// Reports the bitness of another process so the matching 32- or 64-bit automation class
        /// can be chosen. ARM64-native and unknown machine types throw
        /// PlatformNotSupportedException only if that exception escapes the catch blocks. Here the
        /// general catch swallows it, so those cases fall through to the fallback path.
        /// </summary>
        public static ProcessArch GetProcessArchitecture(Process proc)
        {
            // If we couldn't resolve a Process, fall back to our own process bitness.
            if (proc == null)
                return Environment.Is64BitProcess ? ProcessArch.x64 : ProcessArch.x32;

            // --- Preferred path: ask Windows what architecture applies to the target process. ---
            // Windows 10+: Both processMachine and nativeMachine are defined.
            // Older OS layers may leave processMachine = 0 for non-WOW processes; use nativeMachine then.
            try
            {
                ushort processMachine, nativeMachine;
                if (IsWow64Process2(proc.Handle, out processMachine, out nativeMachine))
                {
                    // Example: a 32-bit program on 64-bit Windows gives processMachine 0x014C,
                    // which maps to x32. A native 64-bit program gives 0, so nativeMachine 0x8664
                    // is used, which maps to x64.
                    ushort effective = (processMachine != 0) ? processMachine : nativeMachine;

                    if (effective == IMAGE_FILE_MACHINE_I386)
                        return ProcessArch.x32;

                    if (effective == IMAGE_FILE_MACHINE_AMD64)
                        return ProcessArch.x64;

                    if (effective == IMAGE_FILE_MACHINE_ARM64)
                    {
                        // The enum only supports x32/x64; ARM64-native is neither, so it is treated as unsupported.
                        throw new PlatformNotSupportedException(
                            string.Format("Host process '{0}' (PID {1}) is ARM64-native. Only x86/x64 are supported.",
                                          proc.ProcessName, proc.Id));
                    }

                    // Some other unexpected machine type (shouldn't happen for normal desktop apps).
                    throw new PlatformNotSupportedException("Unsupported process architecture.");
                }
            }
            catch (EntryPointNotFoundException)
            {
                // OS too old for IsWow64Process2 — we'll fall back to IsWow64Process below.
            }
            catch (Exception)
            {
                // Any other failure -> try the fallback path below.
            }

            // --- Fallback path: old API (cannot distinguish ARM64 from x64; we still handle WOW → x32). ---
            try
            {
                bool isWow64 = false;
                // On an ARM64 OS this path reports emulated processes as x64, because the API can
                // only say WOW or not.
                if (IsWow64Process(proc.Handle, ref isWow64))
                {
                    // On 64-bit OS:
                    //   isWow64==true  -> 32-bit process
                    //   isWow64==false -> 64-bit process
                    if (Environment.Is64BitOperatingSystem)
                        return isWow64 ? ProcessArch.x32 : ProcessArch.x64;

                    // On 32-bit OS, the process is always x32.
                    return ProcessArch.x32;
                }
            }
            catch
            {
                // Ignore and fall back.
            }

            // Last-resort heuristic: our own process bitness (not the host's).
            return Environment.Is64BitProcess ? ProcessArch.x64 : ProcessArch.x32;
        }

        // Callback signature (tells Windows how to call us for each visible window).
        private delegate bool EnumWindowsProc(IntPtr hWnd, IntPtr lParam);

        /// <summary>
        /// Finds a visible top-level window owned by the given pid. Returns IntPtr.Zero if none
        /// </summary>
        /// <param name="pid">ProccesId</param>
        private static IntPtr FindTopLevelWindowForPid(int pid)
        {
            // The lambda captures result, so the callback can hand the found handle back out.
            IntPtr result = IntPtr.Zero;

            // iterate windows until we find one belonging to our target PID.
            EnumWindows((h, l) =>
            {
                int windowPid = 0;
                GetWindowThreadProcessId(h, ref windowPid); // who owns this window?
                // Both owner and visibility must match. Hidden helper windows of the same process
                // are skipped.
                if (windowPid == pid && IsWindowVisible(h))
                {
                    // if it's ours AND it's visible, record it and stop enumerating.
                    result = h;
                    return false; // tell EnumWindows to stop
                }
                return true; // not ours or not visible; keep going
            }, IntPtr.Zero);

            return result;
        }

        /// <summary>
        /// Gets the parent process and additional information needed.
        /// Returns null if cannot get it
        /// </summary>
        /// <returns>ParentProcessInfo or null</returns>
        public static ParentProcessInfo GetParentProcessInfo()
        {
            try
            {
                // Current process
                var current = Process.GetCurrentProcess(); // current process

                PROCESS_BASIC_INFORMATION pbiInfo = new PROCESS_BASIC_INFORMATION();
                int returnLength = 0;

                // Information class 0 requests the basic information.
                int status = NtQueryInformationProcess(current.Handle, 0, ref pbiInfo,
                                                       Marshal.SizeOf(pbiInfo), ref returnLength);

                if (status == 0)
                {
                    // PPID is stored in InheritedFromUniqueProcessId
                    int parentPid = pbiInfo.InheritedFromUniqueProcessId.ToInt32();

                    // parent process
                    Process parentProc = Process.GetProcessById(parentPid);

                    //Check if the parentProcess is one of the supported CamProducts and the related addon
                    if (CAMConstants.AvailableProductsByAddon[addonCaller].Contains(parentProc.ProcessName)
                    && IsValidCamProcess(parentProc))
                    {
                        return new ParentProcessInfo()
                        {
                            ParentProcessId = parentPid,
                            ParentProcessName = parentProc.ProcessName,
                            ParentProcessArch = GetProcessArchitecture(parentProc)
                        };
                    }
                }
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// A static field passes the add-on into the lookup, so concurrent calls with different
        /// add-ons would interfere.
        /// </summary>
        private static Addon addonCaller;
        /// <summary>
        /// Gets the parent process and additional information.
        /// Throws an exception with an error messages if it cannot process the parent
        /// </summary>
        /// <returns>ParentProcessInfo object</returns>
        public static ParentProcessInfo GetCamProductProcessInfo(Addon addonExecuted)
        {
            addonCaller = addonExecuted;
            var processInfo = GetParentProcessInfo();
            if (processInfo == null)
                throw new Exception("Could not connect to the main application. Please make sure it is open and try again.");
            else
                return processInfo;
        }

        /// <summary>
        /// Ensures the target process has a reachable UI:
        /// - Same session as the current process
        /// - Either has a main window handle or we can find a visible top-level window for its PID
        /// </summary>
        private static bool IsValidCamProcess(Process proc)
        {
            if (proc == null) return false;

            // If it's already gone, it is not valid
            try { if (proc.HasExited) return false; } catch { /* ignore */ }

            // Is it the current user session
            if (proc.SessionId != Process.GetCurrentProcess().SessionId) return false;

            // Prefer the process's own main window if available, else scan for any visible window
            IntPtr hwnd = proc.MainWindowHandle;
            // MainWindowHandle is zero when the main window is hidden or not yet created, so any
            // visible top-level window is also accepted.
            if (hwnd == IntPtr.Zero)
            {
                hwnd = FindTopLevelWindowForPid(proc.Id);
                if (hwnd == IntPtr.Zero) return false; // no valid UI
            }

            // Must be visible (not just “has a handle”)
            if (IsWindowVisible(hwnd))
            {
                return true;
            }
            else
                return false;
        }
    }
}
