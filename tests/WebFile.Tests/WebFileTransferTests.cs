// Tests of 004 WebFileTransfer (J37 upload, J38 download, J39 list, delete, remote hash and the
// progress form) against the FileServices stand-in that test.sh starts (stubs/WebServices).
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using TeldeVan.Comm.WebFile;
using Xunit;

namespace WebFile.Tests
{
    /// <summary>
    /// xUnit makes a new instance for every test, so dir, name and Folder are fresh each time.
    /// Dispose removes only the local temp directory; server files go only through the tests' own
    /// DeleteFile calls.
    /// </summary>
    public class WebFileTransferTests : IDisposable
    {
        // Local paths are written the Windows way, as the library joins them (MONO_IOMAP maps them).
        readonly string dir = Path.Combine(Path.GetTempPath(), "webfile-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// A random file name per test keeps the server folders of different tests apart.
        /// </summary>
        readonly string name = Guid.NewGuid().ToString("N") + ".bin";
        /// <summary>
        /// Takes the first eight hex digits of name, so a name starting "3f9a2c1b" gives the folder
        /// "wf3f9a2c1b".
        /// </summary>
        string Folder => "wf" + name.Substring(0, 8); // the server folder of each test

        /// <summary>
        /// Only swaps forward slashes for backslashes and leaves every other character as it is.
        /// </summary>
        string Win(string path) => path.Replace('/', '\\');

        byte[] MakeFile(int size)
        {
            var bytes = new byte[size];
            // Seeding with the size makes the content the same on every run for a given size.
            new Random(size).NextBytes(bytes);
            Directory.CreateDirectory(dir);
            File.WriteAllBytes(Path.Combine(dir, name), bytes);
            return bytes;
        }

        public void Dispose()
        {
            if (Directory.Exists(dir)) Directory.Delete(dir, true);
        }

        [Fact]
        public void UploadListDownloadDeleteInAServerFolder()
        {
            // 50000 bytes is 3 × 16384 = 49152 plus 848, so the last of the four chunks is short.
            byte[] bytes = MakeFile(50000); // four chunks of 16 KB
            var wft = new WebFileTransfer();
            wft.HashFileAfterCompletion = true;
            wft.UploadFile(Win(Path.Combine(dir, name)), Folder);

            // Single fails if the folder holds any other file, so this also checks the folder
            // started empty.
            var listed = wft.ListFiles(Folder, false).Single();
            Assert.Equal(name, listed.filename);
            Assert.Equal("50000", listed.filesize);

            // The target is the "down" directory; the file lands there under its own name, as the
            // next line reads it.
            wft.DownloadFile(Win(Path.Combine(dir, "down")), name, Folder);
            Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(dir, "down", name)));
            Assert.True(wft.TransferSuccess);

            Assert.True(wft.DeleteFile(name, Folder));
            Assert.Empty(wft.ListFiles(Folder, false));
        }

        [Fact]
        public void AsyncTransfersWithPauseAndResumeFromTheForm()
        {
            byte[] bytes = MakeFile(50000);
            string down = Path.Combine(dir, "down", name);
            OnUiThread(() =>
            {
                // The asynchronous download from this instance opens a TransferForm, which
                // StartDownloadAndPause looks for among the open forms.
                var wft = new WebFileTransfer(null, true);
                wft.HashFileAfterCompletion = true;
                wft.UploadFileAsynch(Win(Path.Combine(dir, name)), Folder);
                // The upload has to finish before the download starts, or the file is not yet on
                // the server.
                Pump(() => !wft.IsBusy());

                TransferForm form = StartDownloadAndPause(wft, down);
                // The condition is never true, so this pumps for the full half second and gives a
                // paused transfer time to move if the pause failed.
                Pump(() => false, 500);
                Assert.True(wft.IsBusy());
                // A zero length shows that no chunk was written while the download was paused.
                Assert.Equal(0, new FileInfo(down).Length);

                var pause = (Button)form.Controls.Find("btnStop_Resume", true)[0];
                // The same button toggles, so after the first click it reads "&Resume" and a
                // second click resumes.
                Assert.Equal("&Resume", pause.Text);
                pause.PerformClick();
                Pump(() => form.IsDisposed); // the form closes once the download is done
                Assert.True(wft.TransferSuccess);
                wft.DeleteFile(name, Folder);
            });
            // This runs after OnUiThread has returned, so the form has closed and the download is
            // complete.
            Assert.Equal(bytes, File.ReadAllBytes(down));
        }

        [Fact]
        public void CancelFromTheFormDeletesThePartialFile()
        {
            MakeFile(50000);
            new WebFileTransfer().UploadFile(Win(Path.Combine(dir, name)), Folder);
            string down = Path.Combine(dir, "down", name);
            OnUiThread(() =>
            {
                var wft = new WebFileTransfer(null, true);
                TransferForm form = StartDownloadAndPause(wft, down);
                // The partial file exists before the cancel, so the check at the end shows that
                // cancelling removed it.
                Assert.True(File.Exists(down));
                form.CancelButton.PerformClick();
                Pump(() => !wft.IsBusy());
                Assert.False(wft.TransferSuccess);
                wft.DeleteFile(name, Folder);
            });
            Assert.False(File.Exists(down));
        }

        [Fact]
        public void RefusesMissingFilesAndFullServerPaths()
        {
            var wft = new WebFileTransfer();
            wft.MaxRetries = 2;
            // No file exists yet at this path, because MakeFile comes on the next line.
            Assert.Equal("File not found", Assert.Throws<Exception>(() => wft.UploadFile(Win(Path.Combine(dir, name)), "")).Message);
            MakeFile(10);
            string full = "Full path for source directory not allowed";
            // All four operations refuse a server folder with a drive prefix and give the same
            // message.
            Assert.Equal(full, Assert.Throws<Exception>(() => wft.UploadFile(Win(Path.Combine(dir, name)), "C:\\up")).Message);
            Assert.Equal(full, Assert.Throws<Exception>(() => wft.DownloadFile(Win(dir), name, "C:\\up")).Message);
            Assert.Equal(full, Assert.Throws<Exception>(() => wft.ListFiles("C:\\up", false)).Message);
            Assert.Equal(full, Assert.Throws<Exception>(() => wft.DeleteFile(name, "C:\\up")).Message);
            // A file the server lacks: the server answers that the delete failed, and so does DeleteFile.
            var delete = Task.Run(() => wft.DeleteFile(name, ""));
            Assert.True(delete.Wait(10000), "DeleteFile still calls the server");
            Assert.False(delete.Result);
        }

        /// <summary>Starts an asynchronous download in 16 KB chunks, presses Pause on its form at
        /// once and waits until the download has opened its local file.</summary>
        TransferForm StartDownloadAndPause(WebFileTransfer wft, string down)
        {
            wft.AutoSetChunkSize = false;
            // A snapshot of the forms open before the call lets Except pick out only the form this
            // download opened.
            var before = Application.OpenForms.OfType<TransferForm>().ToList();
            wft.DownloadFileAsynch(Win(Path.Combine(dir, "down")), name, Folder);
            TransferForm form = Application.OpenForms.OfType<TransferForm>().Except(before).Single();
            ((Button)form.Controls.Find("btnStop_Resume", true)[0]).PerformClick();
            // Waiting for the local file means the download has really started before the caller
            // checks anything.
            Pump(() => File.Exists(down));
            return form;
        }

        /// <summary>
        /// Returns when done is true or ms has passed, without reporting a timeout; the asserts
        /// that follow catch that case.
        /// </summary>
        static void Pump(Func<bool> done, int ms = 60000)
        {
            var watch = Stopwatch.StartNew();
            while (!done() && watch.ElapsedMilliseconds < ms)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        // One STA thread runs every test body that shows the form: under Mono the worker's progress
        // and completion are posted to the first thread that made a WinForms control.
        static readonly BlockingCollection<Action> uiWork = new BlockingCollection<Action>();

        static WebFileTransferTests()
        {
            // The thread takes queued bodies one at a time, for as long as the process lives.
            var thread = new Thread(() => { foreach (Action work in uiWork.GetConsumingEnumerable()) work(); });
            thread.IsBackground = true;
            // The apartment state must be set before Start.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
        }

        /// <summary>
        /// Queues body on the STA thread and blocks the caller until it ends, so each test still
        /// runs from start to end on its own thread.
        /// </summary>
        static void OnUiThread(Action body)
        {
            Exception error = null;
            using (var done = new ManualResetEventSlim())
            {
                // done.Set is outside the try, so the waiting caller wakes even after a failed
                // assert.
                uiWork.Add(() => { try { body(); } catch (Exception e) { error = e; } done.Set(); });
                done.Wait();
            }
            // Rethrowing through ExceptionDispatchInfo keeps the original stack trace of an assert
            // failure.
            if (error != null) ExceptionDispatchInfo.Capture(error).Throw();
        }
    }
}
