using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace CAMServer.Tests
{
    // J2. ./test.sh runs this assembly as a child of stubs/bin/ViewMateProfessional, the way the
    // host starts an add-on; the refusals run CAMServer.Probe in a process of their own.
    public class AttachTests
    {
        static readonly string Here = Path.GetDirectoryName(typeof(AttachTests).Assembly.Location);

        [Fact]
        public void AttachesToTheLaunchingHost()
        {
            // The parent's pid as Linux tells it (field 4 of /proc/self/stat, after the name).
            var stat = File.ReadAllText("/proc/self/stat");
            int parent = int.Parse(stat.Substring(stat.LastIndexOf(')') + 2).Split(' ')[1]);

            var attach = CAMAttach.GetInstance(Addon.PCBNavigator);

            Assert.Equal(parent, attach.ProcessID);
            // 64-bit Mono: the architecture fallback takes the caller's bitness, so the 64-bit
            // class and the name CAMAttach gives it.
            Assert.Equal("ViewMateProfessional64", attach.CAMProductName);
            Assert.IsType<ViewMateProfessional64.ToolClass>(attach.CAM);
            Assert.Same(attach, CAMAttach.GetInstance(Addon.LayerOrganizer));
        }

        [Theory]
        [InlineData("ViewMate")] // a product that doesn't allow the add-on
        [InlineData(null)]       // no CAM program as parent
        public void RefusesAnotherParent(string host)
        {
            var probe = Path.Combine(Here, "CAMServer.Probe.exe");
            var start = host == null
                ? new ProcessStartInfo("mono", "\"" + probe + "\" PCBNavigator")
                : new ProcessStartInfo(Path.Combine(Here, "../../../../../stubs/bin", host), "mono \"" + probe + "\" PCBNavigator");
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            using (var p = Process.Start(start))
            {
                var output = p.StandardOutput.ReadToEnd().Trim();
                p.WaitForExit();
                Assert.Equal("CAMProduct is not started or is not valid", output);
                Assert.Equal(1, p.ExitCode);
            }
        }
    }
}
