using System.Diagnostics;
using System.IO;
using Xunit;

namespace BRITETOR.Tests
{
    public class LatestVersionTests
    {
        // Runs the tool as its users do: mono BRITETOR.exe <file>, and returns what it left in the file.
        static string Run(string content)
        {
            string dir = Path.GetDirectoryName(typeof(LatestVersionTests).Assembly.Location);
            string exe = Path.GetFullPath(Path.Combine(dir, "../../../../../010_BRITETOR/src/BRITETOR/bin/Debug/net48/BRITETOR.exe"));
            string file = Path.GetTempFileName();
            try
            {
                File.WriteAllText(file, content);
                using (var p = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" \"" + file + "\"") { UseShellExecute = false }))
                    Assert.True(p.WaitForExit(60000));
                return File.ReadAllText(file);
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void LatestVersionOfTheProductReplacesItsNumber()
        {
            Assert.Equal("8.0.15", Run("4"));
        }

        [Theory]
        [InlineData("no number")] // the tag is not a number
        [InlineData("99")]        // the service knows no such product
        public void ErrorStaysWhenNoVersionComesBack(string tag)
        {
            Assert.Equal("Error", Run(tag));
        }
    }
}
