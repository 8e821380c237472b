/*
 * Transfers files between the local disk and a remote file web service in chunks, and lists or
 * deletes files on the server. The public entry points trim and check their arguments and wait
 * once for a busy background worker. They then pack a WorkerArgs and either hand it to the
 * BackgroundWorker (the Asynch methods) or run the matching worker routine on the calling thread.
 * Each service call fills a RequestHeader with fixed client identifiers and, when hashing is on,
 * an MD5 token; the reply headers of the length, size, chunk, listing and hash calls are checked,
 * and failed attempts are retried up to maxRetries. The fields cancelTransfer, pauseTransfer,
 * offset and chunkSize are shared between the progress dialog's button handler and the running
 * transfer loop. Cancellation and a failed final hash comparison remove the partial local file or,
 * for uploads, the remote one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Net;
using System.Threading;

using TeldeVan.Comm.WebFile.WebFileServices;

namespace TeldeVan.Comm.WebFile
{
    //Transfer library
    public class WebFileTransfer
    {
        /// <summary>
        /// Holder for one server directory entry returned by ListFiles. All three values stay
        /// strings, copied from the service's WebFileData entries by PrivateListFiles. The defaults
        /// "", "0" and "0/0/0000" remain only if a FileData is built outside that copy loop.
        /// </summary>
        public class FileData
        {
            private string Filename;
            private string FileSize;
            private string AccessDate;

            public FileData()
            {
                Filename = "";
                FileSize = "0";
                AccessDate = "0/0/0000";
            }

            public string filename
            {
                get
                {
                    return Filename;
                }
                set
                {
                    Filename = value;
                }
            }

            public string filesize
            {
                get
                {
                    return FileSize;
                }
                set
                {
                    FileSize = value;
                }
            }

            public string accessdate
            {
                get
                {
                    return AccessDate;
                }
                set
                {
                    AccessDate = value;
                }
            }
        }

        /// <summary>
        /// Carries one transfer request from the public entry points to the worker routines. For
        /// downloads, dir is the local folder and filename the bare name. For uploads, filename
        /// holds the full local path and dir stays empty, because the worker derives the remote
        /// name from the path. Both directory setters append a trailing backslash to any non-empty
        /// value, so the workers can join folder and name by plain concatenation: "in" and "a.txt"
        /// give "in\a.txt".
        /// </summary>
        private class WorkerArgs
        {
            private string Filename;
            private string Dir;
            private string ServerDir;
            private FileDirection Direction;

            public WorkerArgs()
            {
                Filename = "";
                Dir = "";
                Direction = FileDirection.Download;
                ServerDir = "";
            }

            public string filename
            {
                get
                {
                    return Filename;
                }
                set
                {
                    Filename = value;
                }
            }

            public FileDirection direction
            {
                get
                {
                    return Direction;
                }
                set
                {
                    Direction = value;
                }
            }

            public string dir
            {
                get
                {
                    return Dir;
                }
                set
                {
                    Dir = value;
                    // A value that already ends in a backslash is left alone, and an empty value
                    // stays empty so the bare file name is used unchanged.
                    if ((Dir.Length > 0) && (Dir.Length - 1 != Dir.LastIndexOf(('\\'))))
                        Dir += "\\";
                }
            }

            public string serverDir
            {
                get
                {
                    return ServerDir;
                }
                set
                {
                    ServerDir = value;
                    // Same normalisation for the server-side folder: "reports" becomes "reports\",
                    // which is later prefixed to the name, e.g. "reports\data.csv". The append
                    // goes back through this setter, and its check then sees the trailing
                    // backslash and adds nothing more.
                    if ((ServerDir.Length > 0) && (ServerDir.Length - 1 != serverDir.LastIndexOf(('\\'))))
                        serverDir += "\\";
                }
            }
        }

        /// <summary>
        /// The owner is used only to position the progress dialog and, for the asynchronous
        /// transfers, as the owner passed to Show.
        /// </summary>
        private Form parent;					//Used to center progress dialog if present
        private BackgroundWorker bkgndWorker;	//Thread worker 
        private TransferForm transferForm;		//Progress indicator dialog

        /// <summary>
        /// Set by the Cancel button, CancelAsynchOperation, exhausted retries, a non-recoverable
        /// error and a failed hash comparison. The transfer loops stop on it between chunks, and
        /// TransferSuccess reports its inverse. Each upload or download start clears it.
        /// </summary>
        private bool cancelTransfer;
        /// <summary>
        /// While true, the transfer loops sleep in 250 ms steps before their next chunk until
        /// Resume clears it or a cancel is requested.
        /// </summary>
        private bool pauseTransfer;
        /// <summary>
        /// Byte position of the next chunk in the current file, shared by all four worker routines.
        /// The download entry points also read it: they empty an existing destination file only
        /// while it is zero.
        /// </summary>
        private long offset;
        /// <summary>
        /// Bytes requested or sent per service call. It starts at 16384, is set back to 16384 at
        /// each upload start, and is retuned by CalcAndSetChunkSize when automatic sizing is on.
        /// </summary>
        private int chunkSize;
        private bool autoSetChunkSize;
        /// <summary>
        /// Failures allowed within one phase of an operation (the parameter fetch, then the chunk
        /// loop) before giving up or prompting. Success doesn't reset the counter, so failures add
        /// up across the whole phase.
        /// </summary>
        private int maxRetries;
        /// <summary>
        /// Download-only sampling period in chunks. Uploads use a fixed period of 16.
        /// </summary>
        private int chunkSizeSampleInterval;
        /// <summary>
        /// Target duration in milliseconds for one chunk request, used by CalcAndSetChunkSize to
        /// scale the chunk.
        /// </summary>
        private int preferredTransferDuration;
        /// <summary>
        /// Start of the current timing window; CalcAndSetChunkSize measures elapsed time from here.
        /// </summary>
        protected DateTime startTime;
        /// <summary>
        /// Upper bound in bytes for a chunk. Each transfer replaces it with the value derived from
        /// the server's reply, and the upload routines use zero to mean not yet fetched.
        /// </summary>
        private long maxRequestLength;
        /// <summary>
        /// Controls the progress form and the retry/cancel message boxes. Without it, exhausted
        /// retries end a transfer with false, and listing, delete and hash checks throw instead.
        /// </summary>
        private bool showDialogs;
        /// <summary>
        /// When true, requests for a size, chunk, upload, listing, delete or hash carry an MD5
        /// token of their arguments. Replies to the length, size, chunk, listing and hash calls
        /// must carry the MD5 of the returned value. A mismatch throws and counts as a failed
        /// attempt.
        /// </summary>
        private bool hashRequests;
        /// <summary>
        /// When true, a finished upload or download is confirmed by CheckRemoteHash comparing
        /// whole-file MD5s. A mismatch marks the transfer cancelled, so the copy is deleted.
        /// </summary>
        private bool hashFileAfterCompletion;

        /// <summary>
        /// Shared by Ping and the local hashing in CheckRemoteHash; starting either replaces the
        /// reference. CheckRemoteHash and Dispose abort a thread that is still alive in it.
        /// </summary>
        private Thread hashThread;
        /// <summary>
        /// Handoff between CheckRemoteHash and the CheckLocalFileHash thread. The path is set
        /// before the thread starts, and the result is read only after Join.
        /// </summary>
        private string localFileToHash;
        private string localFileHash;
        /// <summary>
        /// Runs LoadProgress during synchronous transfers, so the modal progress dialog has its own
        /// message loop while the caller's thread does the transfer.
        /// </summary>
        private Thread progressThread;
        /// <summary>
        /// Dialog-enabled instance: progress dialogs are shown, and exhausted retries prompt the
        /// user to retry or cancel.
        /// </summary>
        public WebFileTransfer(Form owner, bool showMessages)
        {
            parent = owner;					//Pointer to the parent form
            showDialogs = showMessages;
            SetDefaults();
        }

        /// <summary>
        /// Silent instance with no owner: no progress form, and failures return false or throw
        /// instead of prompting.
        /// </summary>
        public WebFileTransfer()
        {
            parent = null;
            showDialogs = false;
            SetDefaults();
        }

        /// <summary>
        /// Shared by both constructors. It wires the single BackgroundWorker used by the
        /// asynchronous entry points, so each instance can run one background transfer at a time.
        /// </summary>
        private void SetDefaults()
        {
            offset = 0;
            chunkSize = 16384;				//Sets initial chunk size
            autoSetChunkSize = true;
            maxRetries = 50;
            chunkSizeSampleInterval = 15;
            preferredTransferDuration = 800;
            // Placeholder bound; each transfer replaces it with the server-derived limit before
            // the first chunk.
            maxRequestLength = 4096;
            cancelTransfer = false;
            pauseTransfer = false;
            hashRequests = true;
            hashFileAfterCompletion = false;

            bkgndWorker = new BackgroundWorker();
            bkgndWorker.DoWork += new DoWorkEventHandler(bkgndWorker_DoWork);
            bkgndWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(
                bkgndWorker_RunWorkerCompleted);
            bkgndWorker.ProgressChanged += new ProgressChangedEventHandler(
                bkgndWorker_ProgressChanged);
            // Progress reporting must be enabled, because the transfer code reports percentages
            // and status text through ReportProgress, which reaches bkgndWorker_ProgressChanged.
            bkgndWorker.WorkerReportsProgress = true;
            bkgndWorker.WorkerSupportsCancellation = true;
        }

        /// <summary>
        /// Aborts a hash or ping thread that is still running and asks a busy worker to cancel
        /// before releasing it. CancelAsync only raises the worker's pending-cancellation flag; the
        /// transfer loops stop on cancelTransfer, which CancelAsynchOperation sets.
        /// </summary>
        public void Dispose()
        {
            if (bkgndWorker != null)
            {
                if ((hashThread != null) && (hashThread.IsAlive))
                    hashThread.Abort();
                if (bkgndWorker.IsBusy)
                    bkgndWorker.CancelAsync();
            }
            bkgndWorker.Dispose();
        }

        /// <summary>
        /// Starts the service's Ping on a separate thread and returns at once, without waiting for
        /// or reading any reply. Because it reuses hashThread, a later CheckRemoteHash or Dispose
        /// aborts it if it is still running.
        /// </summary>
        public void Ping()
        {
            FileServices fls = new FileServices();
            hashThread = new Thread(fls.Ping);
            hashThread.Start();
        }

        /// <summary>
        /// Reports only the background worker. A synchronous transfer runs on the caller's thread
        /// and isn't reflected here.
        /// </summary>
        public bool IsBusy()
        {
            return ((bkgndWorker != null) && bkgndWorker.IsBusy);
        }

        /// <summary>
        /// The status message is posted first so the dialog shows the abort. Setting the flag makes
        /// the worker loop exit before its next chunk, after which the worker routine deletes the
        /// partial local or remote file and returns false.
        /// </summary>
        public void CancelAsynchOperation()
        {
            if ((bkgndWorker != null) && bkgndWorker.IsBusy)
            {
                bkgndWorker.ReportProgress(0, "Transfer aborted");
                cancelTransfer = true;
            }
        }

        //Asynch download of a file in chunks from server to user specified directory
        public void DownloadFileAsynch(string destDir, string filename, string sourceDir)
        {
            // Validation gathers the results of all three checks into one newline-separated
            // message. An empty name together with a drive-qualified source such as "C:\x" reports
            // both lines in a single exception, before any folder, file or form is created.
            destDir = destDir.Trim();
            filename = filename.Trim();
            sourceDir = sourceDir.Trim();

            string err = "";
            if (filename.Length == 0)
                err = "Filename to download is required";
            if (destDir.Length == 0)
            {
                if (err.Length > 0) err += "\n";
                err += "Destination directory is required";
            }
            //Confirm that a full path has not been included
            if ((sourceDir.Length > 0) && (sourceDir.Contains(":")))
            {
                if (err.Length > 0) err += "\n";
                err += "Full path for source directory not allowed";
            }
            // A colon marks a drive-qualified path, so only relative server folders are accepted.
            if (err.Length > 0) throw new Exception(err);

            //Confirm trailing directory marker
            if ((destDir.Length - 1) != destDir.LastIndexOf('\\'))
                destDir += "\\";

            //Confirm directory exists and create if needed
            string destFile;
            // Directory creation, naming and truncation share one try, so any IO failure surfaces
            // as the single "Unable to Create destination file" exception, and the original
            // exception's details are not passed on.
            try
            {
                if (!(Directory.Exists(destDir)))
                    Directory.CreateDirectory(destDir);
                destFile = destDir + filename;
                // An existing file is emptied only while the shared offset is zero. The worker
                // reopens the file with OpenOrCreate and writes from position 0 without
                // truncating, so emptying it here keeps old trailing bytes from surviving a
                // shorter download.
                if ((offset == 0) && File.Exists(destFile))
                    File.Create(destFile).Close();
            }
            catch
            {
                throw (new Exception("Unable to Create destination file"));
            }

            //Confirm worker is not busy, wait to retry a little
            if (bkgndWorker != null && bkgndWorker.IsBusy)
            {
                // One 2-second grace wait for a running transfer. If the worker is still busy the
                // call fails rather than queueing, since RunWorkerAsync refuses to start a busy
                // worker.
                Thread.Sleep(2000);
                if (bkgndWorker.IsBusy)
                    throw new Exception("File Transfer is busy, try again later.");
            }

            //Create progress display form
            if (showDialogs)
            {
                // The dialog is created on the calling thread. BackgroundWorker raises progress
                // and completion events through the starting thread's synchronization context, so
                // its handlers can update this form. The Cancel, Pause and Resume buttons arrive
                // through TransferForm_formEvent.
                transferForm = new TransferForm("Downloading " + filename);
                CenterFormToParent();
                transferForm.UpdateStatus("Download initiated...", 0);
                transferForm.formEvent += new TransferFormEvent(TransferForm_formEvent);
                // Show is non-modal, so this method goes on to start the worker and returns while
                // the dialog stays up.
                transferForm.Show(parent);
            }

            //Get the file in the background
            cancelTransfer = false;
            pauseTransfer = false;
            WorkerArgs wargs = new WorkerArgs();
            wargs.dir = destDir;
            wargs.filename = filename;
            wargs.serverDir = sourceDir;
            wargs.direction = FileDirection.Download;
            // Returns immediately. The outcome arrives later as the worker's boolean Result, and
            // in TransferSuccess once the worker has finished.
            bkgndWorker.RunWorkerAsync(wargs);
        }

        //Synchronous download of a file in chunks from server to user specified directory
        public void DownloadFile(string destDir, string filename, string sourceDir)
        {
            // Same validation and folder preparation as DownloadFileAsynch, but without the try
            // wrapper, so directory and file errors reach the caller as their own IO exceptions.
            destDir = destDir.Trim();
            filename = filename.Trim();
            sourceDir = sourceDir.Trim();

            string err = "";
            if (filename.Length == 0)
                err = "Filename to download is required";
            if (destDir.Length == 0)
            {
                if (err.Length > 0) err += "\n";
                err += "Destination directory is required";
            }
            //Confirm that a full path has not been included
            if ((sourceDir.Length > 0) && (sourceDir.Contains(":")))
            {
                if (err.Length > 0) err += "\n";
                err += "Full path for source directory not allowed";
            }
            if (err.Length > 0) throw new Exception(err);

            //Confirm trailing directory marker
            if ((destDir.Length - 1) != destDir.LastIndexOf('\\'))
                destDir += "\\";

            //Confirm directory exits and create if needed
            if (!(Directory.Exists(destDir)))
                Directory.CreateDirectory(destDir);
            string destFile = destDir + filename;
            if ((offset == 0) && File.Exists(destFile))
                File.Create(destFile).Close();

            //Confirm worker is not busy, wait to retry
            if (bkgndWorker != null && bkgndWorker.IsBusy)
            {
                // The busy check still matters here, because a synchronous download shares offset,
                // chunkSize and the flags with the background worker.
                Thread.Sleep(2000);
                if (bkgndWorker.IsBusy)
                    throw new Exception("File Transfer is busy, try again later.");
            }

            //Synchronous function download
            WorkerArgs wargs = new WorkerArgs();
            wargs.dir = destDir;
            wargs.filename = filename;
            wargs.serverDir = sourceDir;
            wargs.direction = FileDirection.Download;
            // Runs the whole transfer on this thread. Its boolean result isn't returned, so
            // callers read TransferSuccess instead.
            WorkerDownloadFile(wargs);
            // Whatever the outcome, the transfer's progress form goes with it.
            if (showDialogs)
                progressThread.Abort();
        }

        //Asynch upload of a file in chunks from user to server specified directory
        public void UploadFileAsynch(string fullFilePath, string destDir)
        {
            // Upload validation stops at the first problem: an empty path or a missing local file
            // throws before the server folder is looked at.
            fullFilePath = fullFilePath.Trim();
            destDir = destDir.Trim();

            string err = "";
            if (fullFilePath.Length == 0)
                err = "Filename to upload is required";
            else if (!(File.Exists(fullFilePath)))
                err = "File not found";
            // The colon test that follows rejects drive-qualified server folders, as the download
            // methods do for their source folder.
            if (err.Length > 0) throw new Exception(err);

            if ((destDir.Length > 0) && (destDir.Contains(":")))
                throw new Exception("Full path for source directory not allowed");

            //Confirm worker is not busy, wait to retry a little
            if (bkgndWorker != null && bkgndWorker.IsBusy)
            {
                Thread.Sleep(2000);
                if (bkgndWorker.IsBusy)
                    throw new Exception("File Transfer is busy, try again later.");
            }

            //Create progress display form
            if (showDialogs)
            {
                // The title shows only the part after the last backslash, e.g. "C:\data\log.txt"
                // gives "Uploading log.txt...".
                transferForm = new TransferForm("Uploading " + fullFilePath.Substring(fullFilePath.LastIndexOf("\\") + 1) + "...");
                CenterFormToParent();
                transferForm.UpdateStatus("Upload initiated...", 0);
                transferForm.formEvent += new TransferFormEvent(TransferForm_formEvent);
                transferForm.Show(parent);
            }

            //Asynchronous function upload
            cancelTransfer = false;
            pauseTransfer = false;
            WorkerArgs wargs = new WorkerArgs();
            // For uploads the server folder goes in serverDir and the whole local path in
            // filename; the worker cuts the remote name out of the path.
            wargs.serverDir = destDir;
            wargs.filename = fullFilePath;
            wargs.direction = FileDirection.Upload;
            bkgndWorker.RunWorkerAsync(wargs);
        }

        //Synchronous upload of a file in chunks from user to server specified directory
        public void UploadFile(string fullFilePath, string destDir)
        {
            // Synchronous counterpart of UploadFileAsynch. Validation and the busy wait match;
            // then WorkerUploadFile runs on this thread and opens its own progress dialog when
            // dialogs are on.
            fullFilePath = fullFilePath.Trim();
            destDir = destDir.Trim();

            string err = "";
            if (fullFilePath.Length == 0)
                err = "Filename to upload is required";
            else if (!(File.Exists(fullFilePath)))
                err = "File not found";
            if (err.Length > 0) throw new Exception(err);

            if ((destDir.Length > 0) && (destDir.Contains(":")))
                throw new Exception("Full path for source directory not allowed");

            //Confirm worker is not busy, wait to retry
            if (bkgndWorker != null && bkgndWorker.IsBusy)
            {
                Thread.Sleep(2000);
                if (bkgndWorker.IsBusy)
                    throw new Exception("File Transfer is busy, try again later.");
            }

            //Synchronous function upload
            cancelTransfer = false;
            pauseTransfer = false;
            WorkerArgs wargs = new WorkerArgs();
            wargs.serverDir = destDir;
            wargs.filename = fullFilePath;
            wargs.direction = FileDirection.Upload;
            WorkerUploadFile(wargs);
            // Whatever the outcome, the transfer's progress form goes with it.
            if (showDialogs)
                progressThread.Abort();
        }

        //Synchonous Get Server File Directory
        public FileData[] ListFiles(string dir, bool status)
        {
            // A trailing backslash is removed later in PrivateListFiles, so "docs" and "docs\"
            // request the same folder.
            dir = dir.Trim();
            if ((dir.Length > 0) && (dir.Contains(":")))
                throw new Exception("Full path for source directory not allowed");

            //Confirm worker is not busy, wait to retry
            if (bkgndWorker != null && bkgndWorker.IsBusy)
            {
                Thread.Sleep(2000);
                if (bkgndWorker.IsBusy)
                    throw new Exception("File Transfer is busy, try again later.");
            }

            // Blocks until the list arrives. With dialogs on, a user cancel yields null; without
            // dialogs, the final failure throws.
            return (PrivateListFiles(dir, status));
        }

        //Synchronous delete of a server file
        public bool DeleteFile(string filename, string dir)
        {
            // Returns the service's delete result. With dialogs on, a cancel after repeated
            // failures returns false; without dialogs, the final failure throws.
            filename = filename.Trim();
            if (filename.Length == 0)
                throw new Exception("Filename missing");
            dir = dir.Trim();
            if ((dir.Length > 0) && (dir.Contains(":")))
                throw new Exception("Full path for source directory not allowed");

            //Confirm worker is not busy, wait to retry
            if (bkgndWorker != null && bkgndWorker.IsBusy)
            {
                Thread.Sleep(2000);
                if (bkgndWorker.IsBusy)
                    throw new Exception("File Transfer is busy, try again later.");
            }

            return (PrivateDeleteFile(filename, dir));
        }

        /// <summary>
        /// These setters only change fields that the next transfer reads. MaxRequestLength in
        /// particular is replaced by the server-derived value at the start of every upload or
        /// download.
        /// </summary>
        public bool AutoSetChunkSize
        {
            set
            {
                autoSetChunkSize = value;
            }
        }

        /// <summary>
        /// Needs to be at least 2 for downloads to retune the chunk size. The window opens on chunk
        /// indexes whose remainder is 0 and closes on those whose remainder is 1, and with 1 the
        /// remainder is always 0.
        /// </summary>
        public int ChunkSizeSampleInterval
        {
            set
            {
                chunkSizeSampleInterval = value;
            }
        }

        /// <summary>
        /// Larger values grow the chunk on a fast link and smaller ones shrink it. The result stays
        /// within 4096 bytes and maxRequestLength.
        /// </summary>
        public int PreferredTransferDuration
        {
            set
            {
                preferredTransferDuration = value;
            }
        }

        public long MaxRequestLength
        {
            set
            {
                maxRequestLength = value;
            }
        }

        /// <summary>
        /// The counter is incremented before the comparison, so a value of 1 gives up, or prompts,
        /// on the very first failure.
        /// </summary>
        public int MaxRetries
        {
            set
            {
                maxRetries = value;
            }
        }

        public bool HashRequests
        {
            set
            {
                hashRequests = value;
            }
        }

        public bool HashFileAfterCompletion
        {
            set
            {
                hashFileAfterCompletion = value;
            }
        }

        /// <summary>
        /// Meaningful once a transfer has ended. It is true unless the last upload or download was
        /// cancelled, exhausted its retries, hit a non-recoverable error or failed the hash
        /// comparison. During a transfer it only shows whether a cancel has been requested.
        /// </summary>
        public bool TransferSuccess
        {
            get
            {
                return (!cancelTransfer);
            }
        }


        /// <summary>
        /// Picks a unit by thresholds and formats with N, which adds group separators and the
        /// culture's default decimals. Sizes from 1,000,000 to 1,048,576 show "1.00 MB", and 1000
        /// to 1024 show "1.00 KB", so no four-digit figure appears in the smaller unit. For
        /// example, 1,500,000 gives about 1.43 MB, 2048 gives 2.00 KB and 512 gives "512 Bytes".
        /// </summary>
        private string FormatFileSize(long size)
        {
            string fsize = "";

            if (size > (1024 * 1024))
            {
                fsize = string.Format("{0:N} MB", Convert.ToDouble(size) / (1024.0 * 1024.0));
            }
            else if (size > 1024)
            {
                if (size > 999999)
                    fsize = "1.00 MB";
                else
                    fsize = string.Format("{0:N} KB", Convert.ToDouble(size) / 1024.0);
            }
            else if (size > 999)
            {
                fsize = "1.00 KB";
            }
            else
            {
                fsize = string.Format("{0} Bytes", size.ToString());
            }

            return fsize;
        }

        /// <summary>
        /// Scales the chunk so one request would take preferredTransferDuration ms at the
        /// throughput measured since startTime. For example, 16384 bytes in 400 ms is 40.96
        /// bytes/ms, and times 800 that gives 32768. The result is raised to at least 4096 and then
        /// capped at maxRequestLength. The return value tells upload callers whether the buffer
        /// must be reallocated.
        /// </summary>
        private bool CalcAndSetChunkSize()
        {
            int size = chunkSize;
            // The elapsed time covers everything since the caller opened the window, including
            // local file work and progress reporting, not only the web request.
            double elapsedTime = DateTime.Now.Subtract(startTime).TotalMilliseconds;
            double transferRateInByesPerMillisecond = (double)(chunkSize) / elapsedTime;
            double newChunkSize = transferRateInByesPerMillisecond * preferredTransferDuration;
            // Get a reasonable chunk size
            chunkSize = (int)Math.Min(maxRequestLength, Math.Max(0x1000, newChunkSize));
            if (chunkSize != size)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Hashes the stream from its current position to its end. BitConverter renders the 16-byte
        /// MD5 as 47 characters of dash-separated hex pairs, the form compared with the server's
        /// tokens.
        /// </summary>
        private static string CalcHashString(Stream fs)
        {
            System.Security.Cryptography.MD5CryptoServiceProvider crypt = new System.Security.Cryptography.MD5CryptoServiceProvider();
            byte[] hash = crypt.ComputeHash(fs);
            return (BitConverter.ToString(hash));
        }

        /// <summary>
        /// Used for chunk tokens and hashes exactly the array given, which is why the upload code
        /// trims the last chunk to its real length before hashing.
        /// </summary>
        private static string CalcHashString(byte[] buffer)
        {
            System.Security.Cryptography.MD5CryptoServiceProvider crypt = new System.Security.Cryptography.MD5CryptoServiceProvider();
            byte[] hash = crypt.ComputeHash(buffer);
            return (BitConverter.ToString(hash));
        }

        /// <summary>
        /// The text is encoded as ASCII, which replaces non-ASCII characters with '?', before
        /// hashing. Used for paths, offsets, sizes, lengths and listing text.
        /// </summary>
        private static string CalcHashString(string str)
        {
            System.Security.Cryptography.MD5CryptoServiceProvider crypt = new System.Security.Cryptography.MD5CryptoServiceProvider();
            ASCIIEncoding encoding = new ASCIIEncoding();
            byte[] buffer = encoding.GetBytes(str);
            byte[] hash = crypt.ComputeHash(buffer);
            return (BitConverter.ToString(hash));
        }

        //Handle button click on progress dialog
        private void TransferForm_formEvent(FormButton buttonPressed)
        {
            if (buttonPressed == FormButton.Cancel)
                cancelTransfer = true;
            else if (buttonPressed == FormButton.Pause)
                pauseTransfer = true;
            else if (buttonPressed == FormButton.Resume)
                pauseTransfer = false;
        }

        //Centers the optional progress footm on the toplevel parent
        private void CenterFormToParent()
        {
            // Centers on the owner's outer bounds and clamps to non-negative screen coordinates.
            // An owner at (100, 50) sized 800×600 with a 400×200 dialog gives (300, 250). With no
            // owner, the form keeps whatever location it had.
            if (parent != null)
            {
                System.Drawing.Size parentSize = parent.Size;
                int x = parentSize.Width / 2 - transferForm.Width / 2 + parent.Location.X;
                if (x < 0) x = 0;
                int y = parentSize.Height / 2 - transferForm.Height / 2 + parent.Location.Y;
                if (y < 0) y = 0;
                transferForm.Location = new System.Drawing.Point(x, y);
            }
        }


        //***********************************************************************
        //Background worker to handle upload/ download file to/ from webservice 
        //***********************************************************************
        private void bkgndWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            // Runs on a thread-pool thread. The routine's boolean becomes the worker's Result,
            // which completion handlers can read.
            WorkerArgs args = (WorkerArgs)e.Argument;

            if (args.direction == FileDirection.Download)
            {
                e.Result = WorkerDownloadFileAsynch(args);
            }
            else //Upload
            {
                e.Result = WorkerUploadFileAsynch(args);
            }
        }

        private void bkgndWorker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // Raised on the thread that started the worker, which for the asynchronous entry
            // points is the thread that created transferForm.
            if (showDialogs)
                transferForm.UpdateStatus((string)e.UserState, e.ProgressPercentage);
        }

        private void bkgndWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Cancelled or failed runs keep their last status, such as "Transfer failed", instead
            // of "Transfer complete". The short delay before closing leaves the final status
            // visible.
            if (showDialogs)
            {
                if (!cancelTransfer)
                    transferForm.UpdateStatus("Transfer complete", 100);
                transferForm.formEvent -= new TransferFormEvent(TransferForm_formEvent);
                transferForm.CloseWithDelay(500);
                transferForm.Dispose();
            }
        }

        /// <summary>
        /// Runs on hashThread while CheckRemoteHash waits for the server, opening the file with
        /// read sharing. On any error it shows a message box regardless of showDialogs and leaves
        /// localFileHash empty. An empty local hash differs from any non-empty remote hash, so the
        /// later comparison fails.
        /// </summary>
        private void CheckLocalFileHash()
        {
            localFileHash = "";
            try
            {
                using (FileStream fs = new FileStream(localFileToHash,
                   FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    localFileHash = (CalcHashString(fs));
                }
            }
            catch (Exception g)
            {
                string msg = String.Format("A non-recoverable error occurred checking " +
                    "local file hash code\n{0}", g.Message);
                MessageBox.Show(msg, "General Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        //***********************************************************************//
        //Background function used to download a file from the server in chunks	 //
        //***********************************************************************//
        private bool WorkerDownloadFileAsynch(WorkerArgs args)
        {
            //Build web service & header objects
            FileServices fls = new FileServices();
            // Each call builds a fresh service proxy and header. After every call the header
            // variable is replaced by the reply header, and the next request overwrites that
            // object's fields before sending.
            RequestHeader header = new RequestHeader();

            //Get the remote file size, required when network not available at 1st attempt
            long remoteFileSize = 0;
            // An empty fileSizeStr means the size hasn't been fetched yet. FormatFileSize never
            // returns an empty string, so the loop below ends as soon as both parameter calls
            // succeed.
            string fileSizeStr = "";

            //File names and paths
            string fn = args.serverDir + args.filename;
            // dir already ends in a backslash from WorkerArgs, so "C:\in\" and "a.txt" name the
            // local file, while fn is the server-relative name such as "reports\a.txt".
            string dir = args.dir;
            string fullFilePath = dir + args.filename;

            //Create needed local variables
            int processingChunk = 0;
            // processingChunk drives the chunk-size sampling; progressPercent is kept so failure
            // messages can post the last reached percentage.
            int tryCnt = 0;
            int progressPercent = 0;

            //Get the maximum length for a chunk from the server - request loops in return
            long length;
            do
            {
                //Try to get the file parameters from the server
                try
                {
                    // The request header names the operation with fixed client values, and the
                    // reply must carry the matching server values, otherwise the attempt throws
                    // and counts as a failure.
                    header.userName = "Client";
                    header.password = "MaxLength";
                    fls.RequestHeaderValue = header;
                    length = fls.GetMaxRequestLength();
                    header = fls.RequestHeaderValue;
                    if ((header.userName == null) || (header.password == null) ||
                        (header.userName != "Server") || (header.password != "ReturnMaxLength"))
                        throw new Exception("Returned Username/ Password do not match");
                    // The length token must be the MD5 of the returned value's decimal text. The
                    // value is then read as 1024-byte units less a 2048-byte margin: 4096 gives
                    // 4,192,256 bytes, and Math.Max keeps the limit at 1 or more.
                    if (hashRequests)
                        if ((header.token == null) || (header.token != CalcHashString(length.ToString())))
                            throw new Exception("Returned hash code does not match");

                    // 2k a buffer for request overhead
                    maxRequestLength = Math.Max(1, (length * 1024) - 2048);

                    //Get the remote file size, required when network not available at 1st attempt
                    header.userName = "Client";
                    // The size request's token is the MD5 of the server-relative name.
                    header.password = "GetServerFileSize";
                    if (hashRequests)
                    {
                        header.token = CalcHashString(fn);
                        header.tokenLen = header.token.Length.ToString();
                    }
                    else
                    {
                        header.token = "";
                        header.tokenLen = "0";
                    }
                    fls.RequestHeaderValue = header;
                    // The size reply is verified the same way, with its token hashed from the
                    // decimal size. Only after that is fileSizeStr set, which ends the loop.
                    remoteFileSize = fls.GetFileSize(fn);
                    header = fls.RequestHeaderValue;
                    if ((header.userName == null) || (header.password == null) ||
                        (header.userName != "Server") || (header.password != "ReplyServerFileSize"))
                        throw new Exception("Returned Username/ Password do not match");
                    if (hashRequests)
                    {
                        if ((header.token == null) || (header.token != CalcHashString(remoteFileSize.ToString())))
                            throw new Exception("Returned hash code does not match");
                    }
                    fileSizeStr = FormatFileSize(remoteFileSize);
                    //Proceed with transferring the file in chucks since no exception thrown
                }
                catch (WebException e1)
                {
                    // Below maxRetries the loop repeats at once, with no delay. At the limit a
                    // prompt lets the user reset the counter; Cancel, or the no-dialog case, marks
                    // the transfer cancelled and returns false without touching the local file.
                    if (++tryCnt >= maxRetries)
                    {
                        if (showDialogs)
                        {
                            string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                            if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                            {
                                bkgndWorker.ReportProgress(progressPercent, "Transfer failed");
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                        else
                        {
                            cancelTransfer = true;
                            return (false);
                        }
                    }
                }
                catch (Exception e2)
                {
                    // Other failures, including mismatched reply identifiers or hashes, follow the
                    // same counting but show the file name and the exception text.
                    if (++tryCnt >= maxRetries)
                    {
                        if (showDialogs)
                        {
                            string msg = String.Format("Error transferring file: " +
                                "{0}\n{1}", fn, e2.Message);
                            if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                            {
                                bkgndWorker.ReportProgress(progressPercent, "Transfer failed");
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                        else
                        {
                            cancelTransfer = true;
                            return (false);
                        }
                    }
                }
            } while (fileSizeStr.Length == 0);

            //Set the offset to 0 if appending file
            offset = 0;
            // Downloads restart from offset 0 here, so the seek below lands on the file start, and
            // the failure counter starts fresh for the chunk phase.
            tryCnt = 0;

            // Any exception that escapes the chunk loop, such as the file being unopenable, is
            // treated as non-recoverable. It marks the transfer cancelled, so the code after the
            // loop deletes the file.
            try
            {
                //Create the local file to download to already created
                using (FileStream localFile = new FileStream(fullFilePath,
                    FileMode.OpenOrCreate, FileAccess.Write))
                {
                    // Opened for writing without truncation. Positions past the last written byte
                    // keep their old contents, which the entry points' emptying step accounts for.
                    localFile.Seek(offset, SeekOrigin.Begin);
                    // Runs until the received bytes reach the size fetched earlier or a cancel is
                    // requested. A zero-byte remote file skips the loop entirely, so the
                    // percentage division below never sees a zero size.
                    while ((offset < remoteFileSize) && (!cancelTransfer))
                    {
                        // Pausing sleeps in 250 ms steps, and a cancel also ends the wait. The
                        // loop condition is rechecked only after this iteration's chunk request.
                        if (pauseTransfer)
                        {
                            do
                            {
                                Thread.Sleep(250);
                            }
                            while ((pauseTransfer) && (!cancelTransfer));
                        }
                        //Calculate the chunk size
                        if (autoSetChunkSize)
                        {
                            // With the default interval of 15, the timer restarts on chunk indexes
                            // 0, 15, 30... and the size is recomputed on 1, 16, 31... Each
                            // measurement therefore spans one chunk request plus its write and
                            // progress report.
                            if (processingChunk % chunkSizeSampleInterval == 0)
                                startTime = DateTime.Now;
                            else if (processingChunk % chunkSizeSampleInterval == 1)
                                CalcAndSetChunkSize();
                        }

                        //Retrieve a chunk from the source URL and write it to the local file
                        try
                        {
                            header.userName = "Client";
                            header.password = "DownloadServerFile";
                            if (hashRequests)
                            {
                                // The token covers name, offset and requested size joined as text.
                                // For example, "reports\a.txt" at offset 32768 with size 16384
                                // hashes "reports\a.txt3276816384".
                                header.token = CalcHashString(fn + offset.ToString() +
                                    chunkSize.ToString());
                                header.tokenLen = header.token.Length.ToString();
                            }
                            else
                            {
                                header.token = "";
                                header.tokenLen = "0";
                            }
                            fls.RequestHeaderValue = header;
                            // The returned array may be shorter than chunkSize near the end of the
                            // file. Its own length is what gets written and added to offset.
                            byte[] fileChunk = fls.GetFile(fn, offset, chunkSize);
                            header = fls.RequestHeaderValue;
                            if ((header.userName == null) || (header.password == null) ||
                                (header.userName != "Server") || (header.password != "ReplyGetFile"))
                                throw new Exception("Returned Username/ Password do not match");
                            // A chunk is written only after the identifiers and content hash check
                            // out, so a rejected chunk is requested again from the same offset.
                            if (hashRequests)
                                if ((header.token == null) || (header.token != CalcHashString(fileChunk)))
                                    throw new Exception("Returned hash code does not match");

                            localFile.Write(fileChunk, 0, fileChunk.Length);
                            offset += fileChunk.Length;
                        }
                        catch (WebException wex)
                        {
                            // Network failures in the chunk phase retry the same offset with no
                            // delay. When the user cancels at the prompt, the partial local file
                            // is deleted before returning false.
                            Console.WriteLine(wex.Message);
                            //Retry logic
                            if (++tryCnt >= maxRetries)
                            {
                                if (showDialogs)
                                {
                                    String wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                                    if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                        MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                        tryCnt = 0;
                                    else
                                    {
                                        try
                                        {
                                            if (File.Exists(fullFilePath))
                                                File.Delete(fullFilePath);
                                        }
                                        catch
                                        {
                                        }
                                        bkgndWorker.ReportProgress(progressPercent, "Transfer failed");
                                        cancelTransfer = true;
                                        return false;
                                    }
                                }
                                else
                                {
                                    cancelTransfer = true;
                                    return (false);
                                }
                            }
                        }
                        catch (Exception e3)
                        {
                            //Retry logic
                            if (++tryCnt >= maxRetries)
                            {
                                // This branch also covers local write errors and mismatched reply
                                // identifiers or hashes, under the same counting and prompt rules.
                                if (showDialogs)
                                {
                                    string msg = String.Format("Error transferring file: " +
                                        "{0}\n{1}", fn, e3.Message);
                                    if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                        MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                        tryCnt = 0;
                                    else
                                    {
                                        try
                                        {
                                            if (File.Exists(fullFilePath))
                                                File.Delete(fullFilePath);
                                        }
                                        catch
                                        {
                                        }
                                        bkgndWorker.ReportProgress(progressPercent, "Transfer failed");
                                        cancelTransfer = true;
                                        return false;
                                    }
                                }
                                else
                                {
                                    cancelTransfer = true;
                                    return false;
                                }
                            }
                        }
                        //Update progress and loop until all chunks transferred
                        progressPercent =
                            (int)((decimal)offset / remoteFileSize * 100);
                        // Uses decimal division for the percentage: 524288 of 1048576 bytes
                        // reports 50. It is also reported after a failed attempt, with the
                        // unchanged offset.
                        bkgndWorker.ReportProgress(progressPercent,
                            string.Format("{0} / {1} completed",
                            FormatFileSize(offset), fileSizeStr));
                        processingChunk++;
                    }
                    localFile.Close();
                }
            }
            catch (Exception g)
            {
                if (showDialogs)
                {
                    string msg = String.Format("A non-recoverable error occuered transferring file: " +
                        "{0}\n{1}", fn, g.Message);
                    MessageBox.Show(msg, "General Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                cancelTransfer = true;
            }

            // With hash checking on and no cancel, the result comes from the whole-file
            // comparison; otherwise a finished loop counts as success.
            bool status = true;
            if ((hashFileAfterCompletion) && (!cancelTransfer))
                status = CheckRemoteHash(fn, fullFilePath);

            // Any cancel, whether from the user, a non-recoverable error or a hash mismatch,
            // removes the local file. Deletion errors are ignored, so the method still returns
            // false.
            if (cancelTransfer)
            {
                try
                {
                    if (File.Exists(fullFilePath))
                        File.Delete(fullFilePath);
                }
                catch
                {
                }
                return (false);
            }
            else
                return (status);
        }


        //***********************************************************************//
        //Thread function used to display the progress dialog					 //
        //***********************************************************************//
        private void LoadProgress()
        {
            // Creates the dialog on the progress thread, so that thread owns it and pumps its
            // messages through ShowDialog. The transfer thread spins until transferForm is
            // non-null before using it. When the dialog closes, ShowDialog returns and the thread
            // aborts itself.
            transferForm = new TransferForm(String.Empty);
            CenterFormToParent();
            transferForm.formEvent += new TransferFormEvent(TransferForm_formEvent);
            transferForm.ShowDialog();
            progressThread.Abort();
        }

        /// <summary>
        /// Synchronous download: the same two phases, retry rules and cleanup as
        /// WorkerDownloadFileAsynch, run on the caller's thread. Status goes straight to
        /// transferForm instead of through worker progress events.
        /// </summary>
        private bool WorkerDownloadFile(WorkerArgs args)
        {
            //Build web service & header objects
            FileServices fls = new FileServices();
            RequestHeader header = new RequestHeader();

            //Create progress form if required
            if (showDialogs)
            {
                // The field is nulled first so the spin-wait below ends only once LoadProgress has
                // assigned the new dialog.
                transferForm = null;
                progressThread = new Thread(LoadProgress);
                progressThread.Start();
                while (transferForm == null)
                    Thread.Sleep(10);

                //Update status for display
                transferForm.UpdateTitle("Downloading " + args.filename);
                transferForm.UpdateStatus("Download initiated...", 0);
            }

            // Cleared here because DownloadFile doesn't reset the flags before calling this
            // routine.
            cancelTransfer = false;
            pauseTransfer = false;

            //Get the remote file size, required when network not available at 1st attempt
            long remoteFileSize = 0;
            string fileSizeStr = "";

            //File names and paths
            string fn = args.serverDir + args.filename;
            string dir = args.dir;
            string fullFilePath = dir + args.filename;

            //Create needed local variables
            int processingChunk = 0;
            int tryCnt = 0;
            int progressPercent = 0;

            //Get the maximum length for a chunk from the server - request loops in return
            long length;
            do
            {
                //Try to get the file parameters from the server
                try
                {
                    header.userName = "Client";
                    header.password = "MaxLength";
                    fls.RequestHeaderValue = header;
                    length = fls.GetMaxRequestLength();
                    header = fls.RequestHeaderValue;
                    if ((header.userName == null) || (header.password == null) ||
                        (header.userName != "Server") || (header.password != "ReturnMaxLength"))
                        throw new Exception("Returned Username/ Password do not match");
                    if (hashRequests)
                        if ((header.token == null) || (header.token != CalcHashString(length.ToString())))
                            throw new Exception("Returned hash code does not match");

                    // 2k a buffer for request overhead
                    maxRequestLength = Math.Max(1, (length * 1024) - 2048);

                    //Get the remote file size, required when network not available at 1st attempt
                    header.userName = "Client";
                    header.password = "GetServerFileSize";
                    if (hashRequests)
                    {
                        header.token = CalcHashString(fn);
                        header.tokenLen = header.token.Length.ToString();
                    }
                    else
                    {
                        header.token = "";
                        header.tokenLen = "0";
                    }
                    fls.RequestHeaderValue = header;
                    remoteFileSize = fls.GetFileSize(fn);
                    header = fls.RequestHeaderValue;
                    if ((header.userName == null) || (header.password == null) ||
                        (header.userName != "Server") || (header.password != "ReplyServerFileSize"))
                        throw new Exception("Returned Username/ Password do not match");
                    if (hashRequests)
                    {
                        if ((header.token == null) || (header.token != CalcHashString(remoteFileSize.ToString())))
                            throw new Exception("Returned hash code does not match");
                    }
                    fileSizeStr = FormatFileSize(remoteFileSize);
                    //Proceed with transferring the file in chucks since no exception thrown
                }
                catch (WebException e1)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        if (showDialogs)
                        {
                            string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                            if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                            {
                                // The dialog is left showing "Transfer failed" when this returns;
                                // DownloadFile then aborts the progress thread that owns it.
                                transferForm.UpdateStatus("Transfer failed", progressPercent);
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                        else
                        {
                            cancelTransfer = true;
                            return (false);
                        }
                    }
                }
                catch (Exception e2)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        if (showDialogs)
                        {
                            string msg = String.Format("Error transferring file: " +
                                "{0}\n{1}", fn, e2.Message);
                            if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                            {
                                transferForm.UpdateStatus("Transfer failed", progressPercent);
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                        else
                        {
                            cancelTransfer = true;
                            return (false);
                        }
                    }
                }
            } while (fileSizeStr.Length == 0);

            //Set the offset to 0 if appending file
            offset = 0;
            // Same restart of offset and failure counter as in the asynchronous routine before the
            // chunk phase begins.
            tryCnt = 0;

            try
            {
                //Create the local file to download to already created
                using (FileStream localFile = new FileStream(fullFilePath,
                    FileMode.OpenOrCreate, FileAccess.Write))
                {
                    localFile.Seek(offset, SeekOrigin.Begin);
                    while ((offset < remoteFileSize) && (!cancelTransfer))
                    {
                        if (pauseTransfer)
                        {
                            do
                            {
                                Thread.Sleep(250);
                            }
                            while ((pauseTransfer) && (!cancelTransfer));
                        }
                        //Calculate the chunk size
                        if (autoSetChunkSize)
                        {
                            // Uses chunkSizeSampleInterval like the asynchronous download, whereas
                            // both upload routines sample every 16 chunks.
                            if (processingChunk % chunkSizeSampleInterval == 0)
                                startTime = DateTime.Now;
                            else if (processingChunk % chunkSizeSampleInterval == 1)
                                CalcAndSetChunkSize();
                        }

                        //Retrieve a chunk from the source URL and write it to the local file
                        try
                        {
                            header.userName = "Client";
                            header.password = "DownloadServerFile";
                            if (hashRequests)
                            {
                                header.token = CalcHashString(fn + offset.ToString() +
                                    chunkSize.ToString());
                                header.tokenLen = header.token.Length.ToString();
                            }
                            else
                            {
                                header.token = "";
                                header.tokenLen = "0";
                            }
                            fls.RequestHeaderValue = header;
                            byte[] fileChunk = fls.GetFile(fn, offset, chunkSize);
                            header = fls.RequestHeaderValue;
                            if ((header.userName == null) || (header.password == null) ||
                                (header.userName != "Server") || (header.password != "ReplyGetFile"))
                                throw new Exception("Returned Username/ Password do not match");
                            if (hashRequests)
                                if ((header.token == null) || (header.token != CalcHashString(fileChunk)))
                                    throw new Exception("Returned hash code does not match");

                            localFile.Write(fileChunk, 0, fileChunk.Length);
                            offset += fileChunk.Length;
                        }
                        catch (WebException wex)
                        {
                            Console.WriteLine(wex.Message);
                            //Retry logic
                            if (++tryCnt >= maxRetries)
                            {
                                if (showDialogs)
                                {
                                    String wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                                    if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                        MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                        tryCnt = 0;
                                    else
                                    {
                                        try
                                        {
                                            if (File.Exists(fullFilePath))
                                                File.Delete(fullFilePath);
                                        }
                                        catch
                                        {
                                        }
                                        transferForm.UpdateStatus("Transfer failed", progressPercent);
                                        cancelTransfer = true;
                                        return false;
                                    }
                                }
                                else
                                {
                                    cancelTransfer = true;
                                    return (false);
                                }
                            }
                        }
                        catch (Exception e3)
                        {
                            //Retry logic
                            if (++tryCnt >= maxRetries)
                            {
                                if (showDialogs)
                                {
                                    string msg = String.Format("Error transferring file: " +
                                        "{0}\n{1}", fn, e3.Message);
                                    if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                        MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                        tryCnt = 0;
                                    else
                                    {
                                        try
                                        {
                                            if (File.Exists(fullFilePath))
                                                File.Delete(fullFilePath);
                                        }
                                        catch
                                        {
                                        }
                                        transferForm.UpdateStatus("Transfer failed", progressPercent);
                                        cancelTransfer = true;
                                        return false;
                                    }
                                }
                                else
                                {
                                    cancelTransfer = true;
                                    return false;
                                }
                            }
                        }
                        //Update progress and loop until all chunks transferred
                        progressPercent =
                            (int)((decimal)offset / remoteFileSize * 100);
                        // Status is written only when dialogs are on, since no worker is running
                        // to carry progress events here.
                        if (showDialogs)
                            transferForm.UpdateStatus(string.Format("{0} / {1} completed",
                                FormatFileSize(offset), fileSizeStr), progressPercent);
                        processingChunk++;
                    }
                    localFile.Close();
                }
            }
            catch (Exception g)
            {
                if (showDialogs)
                {
                    string msg = String.Format("A non-recoverable error occuered transferring file: " +
                        "{0}\n{1}", fn, g.Message);
                    MessageBox.Show(msg, "General Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                cancelTransfer = true;
            }

            // CheckRemoteHash is shared with the background path and posts its "Checking file
            // hash..." status through bkgndWorker rather than through transferForm directly.
            bool status = true;
            if ((hashFileAfterCompletion) && (!cancelTransfer))
                status = CheckRemoteHash(fn, fullFilePath);

            if (cancelTransfer)
            {
                try
                {
                    if (File.Exists(fullFilePath))
                        File.Delete(fullFilePath);
                }
                catch
                {
                }
                return (false);
            }
            else
            {
                // On success the button handler is detached and the progress thread stopped here,
                // ending the dialog shown by LoadProgress.
                if (showDialogs)
                {
                    if (!cancelTransfer)
                        transferForm.UpdateStatus("Transfer complete", 100);
                    transferForm.formEvent -= new TransferFormEvent(TransferForm_formEvent);
                    progressThread.Abort();
                    // Clearing the field leaves nothing behind for the next synchronous transfer's
                    // spin-wait to mistake for a ready dialog.
                    transferForm = null;
                }
                return (status);
            }
        }

        //****************************************************************************************//
        //Background function used to upload a file to the server in chunks
        //****************************************************************************************//
        private bool WorkerUploadFileAsynch(WorkerArgs args)
        {
            //Build web service & header objects
            FileServices fls = new FileServices();
            // Uploads reset chunkSize to 16384 for each file and allocate a buffer of that size.
            // The buffer is replaced whenever the tuned size changes, and trimmed for the last
            // short read.
            RequestHeader header = new RequestHeader();

            //Create needed variables
            string fn = args.filename;
            // The part after the last backslash, e.g. "C:\data\log.txt" gives "log.txt"; it is
            // joined to serverDir to form the remote name.
            string simpleName = fn.Substring(fn.LastIndexOf("\\") + 1);
            // The local length is the progress denominator. A zero-length file breaks out on the
            // first read, before any division, so nothing is sent.
            long fileSize = new System.IO.FileInfo(fn).Length;
            chunkSize = 16384;
            byte[] fileChunk = new byte[this.chunkSize];
            int processingChunk = 0;
            int tryCnt = 0;
            int progressPercent = 0;

            //Get the maximum length for a chunk from the server - request loops in return
            maxRequestLength = 0;
            // maxRequestLength was set to zero to mean not yet fetched, and the Math.Max below
            // keeps a fetched value at 1 or more, so the loop exits exactly on a successful
            // handshake.
            long length;
            do
            {
                try
                {
                    header.userName = "Client";
                    header.password = "MaxLength";
                    fls.RequestHeaderValue = header;
                    length = fls.GetMaxRequestLength();
                    header = fls.RequestHeaderValue;
                    if ((header.userName == null) || (header.password == null) ||
                        (header.userName != "Server") || (header.password != "ReturnMaxLength"))
                        throw new Exception("Returned Username/ Password do not match");
                    if (hashRequests)
                        if ((header.token == null) || (header.token != CalcHashString(length.ToString())))
                            throw new Exception("Returned hash code does not match");

                    // 2k a buffer for request overhead
                    maxRequestLength = Math.Max(1, (length * 1024) - 2048);
                }
                catch (WebException web)
                {
                    // Parameter failures follow the same retry and prompt rules as downloads.
                    // Nothing exists on the server yet, so giving up here needs no cleanup.
                    Console.WriteLine(web.Message);
                    if (++tryCnt >= maxRetries)
                    {
                        if (showDialogs)
                        {
                            string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                            if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                            {
                                bkgndWorker.ReportProgress(progressPercent, "Transfer failed");
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                        else
                        {
                            cancelTransfer = true;
                            return (false);
                        }
                    }
                }
                catch (Exception gex)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        if (showDialogs)
                        {
                            string msg = String.Format("Error transferring file: {0}\n{1}", simpleName, gex.Message);
                            if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                            {
                                bkgndWorker.ReportProgress(progressPercent, "Transfer failed");
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                        else
                        {
                            cancelTransfer = true;
                            return (false);
                        }
                    }
                }
            } while (maxRequestLength == 0);

            tryCnt = 0;

            // Read the local file and send data in chunks
            offset = 0;
            // Opened read-only; the finally block releases it even when a prompt's Cancel returns
            // from inside the loop.
            FileStream localFile = new FileStream(fn, FileMode.Open,
                FileAccess.Read);
            try
            {
                // offset tracks the remote write position and the stream position tracks the local
                // one. Both start at 0 and advance together only on a successful send.
                localFile.Position = offset;
                int bytesRead;
                do
                {
                    if (pauseTransfer)
                    {
                        do
                        {
                            Thread.Sleep(250);
                        }
                        while ((pauseTransfer) && (!cancelTransfer));
                    }

                    // Reads up to chunkSize bytes into a buffer whose length is kept equal to
                    // chunkSize.
                    bytesRead = localFile.Read(fileChunk, 0, chunkSize);
                    if (bytesRead == 0)
                        break; //Upload complete
                    // A short read marks the file's end, so chunkSize and the buffer shrink to the
                    // bytes read and the hash and PutFile cover only real data. With automatic
                    // sizing off, a 40,000-byte file goes as 16384, 16384 and then 7232 bytes.
                    if (bytesRead != fileChunk.Length)
                    {
                        // the last chuck of file, strip off the empty bytes
                        chunkSize = bytesRead;
                        byte[] newFileChunk = new byte[bytesRead];
                        Array.Copy(fileChunk, newFileChunk, bytesRead);
                        fileChunk = newFileChunk;
                    }
                    try
                    {
                        header.userName = "Client";
                        header.password = "UploadServerFile";
                        if (hashRequests)
                        {
                            // The token joins three MD5 strings, of the remote name, the chunk
                            // bytes and the offset text, for 141 characters in all, which tokenLen
                            // carries as "141".
                            header.token = CalcHashString(args.serverDir + simpleName) +
                                CalcHashString(fileChunk) + CalcHashString(offset.ToString());
                            header.tokenLen = header.token.Length.ToString();
                        }
                        else
                        {
                            header.token = "";
                            header.tokenLen = "0";
                        }
                        fls.RequestHeaderValue = header;
                        // Success here means PutFile returned without throwing.
                        fls.PutFile(args.serverDir + simpleName, fileChunk, offset);

                        // The window opens after the chunk at index 0, 16, 32... is sent and
                        // closes after the next one. A size change replaces the buffer before the
                        // following read.
                        if (autoSetChunkSize)
                        {
                            if (processingChunk % 16 == 0)
                                startTime = DateTime.Now;
                            else if (processingChunk % 16 == 1)
                            {
                                if (CalcAndSetChunkSize())
                                    fileChunk = new byte[chunkSize];
                            }
                        }

                        // offset moves only after a successful send, so a failed chunk is resent
                        // to the same position.
                        offset += bytesRead;
                        progressPercent = (int)((decimal)offset / fileSize * 100);
                        bkgndWorker.ReportProgress(progressPercent,
                            string.Format("{0} / {1} completed", FormatFileSize(offset),
                            FormatFileSize(fileSize)));
                    }
                    catch (WebException wex)
                    {
                        // Rewinding by the bytes just read makes the next Read return the same
                        // data for the retry.
                        localFile.Position -= bytesRead;
                        if (++tryCnt >= maxRetries)
                        {
                            if (showDialogs)
                            {
                                string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                                if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                    MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                    tryCnt = 0;
                                else
                                {
                                    bkgndWorker.ReportProgress(progressPercent, "Transfer failed");
                                    cancelTransfer = true;
                                    return (false);
                                }
                            }
                            else
                            {
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        localFile.Position -= bytesRead;	// not needing to retry from the start, but also to make code reusable
                        if (++tryCnt >= maxRetries)
                        {
                            if (showDialogs)
                            {
                                string msg = String.Format("Error transferring file: {0}\n{1}", simpleName, ex.Message);
                                if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                    MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                    tryCnt = 0;
                                else
                                {
                                    bkgndWorker.ReportProgress(progressPercent, "Transfer failed");
                                    cancelTransfer = true;
                                    return (false);
                                }
                            }
                            else
                            {
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                    }
                    // The loop ends on the zero-byte read's break or on a cancel. A cancel that
                    // ends a pause still lets that iteration read and send one more chunk.
                    processingChunk++;
                } while ((bytesRead > 0) && (!cancelTransfer));
                localFile.Close();
            }
            finally
            {
                if (localFile != null)
                    localFile.Dispose();
            }

            // Verification compares the remote file, named by server folder and simple name, with
            // the local source file.
            bool status = true;
            if ((hashFileAfterCompletion) && (!cancelTransfer))
                status = CheckRemoteHash(args.serverDir + simpleName, fn);

            // On any cancel the partially uploaded remote file is deleted through
            // PrivateDeleteFile. Exceptions it throws are swallowed, so the result stays false.
            if (cancelTransfer)
            {
                try
                {
                    PrivateDeleteFile(simpleName, args.serverDir);
                }
                catch
                {
                }
                return (false);
            }
            else
                return (status);
        }

        //****************************************************************************************//
        //Function used to upload a file to the server in chunks
        //****************************************************************************************//
        private bool WorkerUploadFile(WorkerArgs args)
        {
            //Build web service & header objects
            FileServices fls = new FileServices();
            // Synchronous upload that follows WorkerUploadFileAsynch step for step, with its own
            // dialog on progressThread and direct UpdateStatus calls in place of worker progress
            // events.
            RequestHeader header = new RequestHeader();

            //Create progress form if required
            if (showDialogs)
            {
                transferForm = null;
                progressThread = new Thread(LoadProgress);
                progressThread.Start();
                while (transferForm == null)
                    Thread.Sleep(10);

                //Update status for display
                transferForm.UpdateTitle("Uploading " + args.filename);
                transferForm.UpdateStatus("Upload initiated...", 0);
            }

            // Cleared after the dialog is up, so a button pressed while it was opening doesn't
            // carry into the transfer.
            cancelTransfer = false;
            pauseTransfer = false;

            //Create needed variables
            string fn = args.filename;
            string simpleName = fn.Substring(fn.LastIndexOf("\\") + 1);
            long fileSize = new System.IO.FileInfo(fn).Length;
            chunkSize = 16384;
            byte[] fileChunk = new byte[this.chunkSize];
            int processingChunk = 0;
            int tryCnt = 0;
            int progressPercent = 0;

            //Get the maximum length for a chunk from the server - request loops in return
            maxRequestLength = 0;
            long length;
            do
            {
                try
                {
                    header.userName = "Client";
                    header.password = "MaxLength";
                    fls.RequestHeaderValue = header;
                    length = fls.GetMaxRequestLength();
                    header = fls.RequestHeaderValue;
                    if ((header.userName == null) || (header.password == null) ||
                        (header.userName != "Server") || (header.password != "ReturnMaxLength"))
                        throw new Exception("Returned Username/ Password do not match");
                    if (hashRequests)
                        if ((header.token == null) || (header.token != CalcHashString(length.ToString())))
                            throw new Exception("Returned hash code does not match");

                    // 2k a buffer for request overhead
                    maxRequestLength = Math.Max(1, (length * 1024) - 2048);
                }
                catch (WebException web)
                {
                    Console.WriteLine(web.Message);
                    if (++tryCnt >= maxRetries)
                    {
                        if (showDialogs)
                        {
                            string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                            if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                            {
                                // The dialog keeps showing "Transfer failed" until UploadFile
                                // aborts the progress thread after this returns.
                                transferForm.UpdateStatus("Transfer failed", progressPercent);
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                        else
                        {
                            cancelTransfer = true;
                            return (false);
                        }
                    }
                }
                catch (Exception gex)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        if (showDialogs)
                        {
                            string msg = String.Format("Error transferring file: {0}\n{1}", simpleName, gex.Message);
                            if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                            {
                                transferForm.UpdateStatus("Transfer failed", progressPercent);
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                        else
                        {
                            cancelTransfer = true;
                            return (false);
                        }
                    }
                }
            } while (maxRequestLength == 0);

            tryCnt = 0;

            // Read the local file and send data in chunks
            offset = 0;
            FileStream localFile = new FileStream(fn, FileMode.Open,
                FileAccess.Read);
            try
            {
                localFile.Position = offset;
                int bytesRead;
                do
                {
                    if (pauseTransfer)
                    {
                        do
                        {
                            Thread.Sleep(250);
                        }
                        while ((pauseTransfer) && (!cancelTransfer));
                    }

                    bytesRead = localFile.Read(fileChunk, 0, chunkSize);
                    if (bytesRead == 0)
                        break; //Upload complete
                    if (bytesRead != fileChunk.Length)
                    {
                        // the last chuck of file, strip off the empty bytes
                        chunkSize = bytesRead;
                        byte[] newFileChunk = new byte[bytesRead];
                        Array.Copy(fileChunk, newFileChunk, bytesRead);
                        fileChunk = newFileChunk;
                    }
                    try
                    {
                        header.userName = "Client";
                        header.password = "UploadServerFile";
                        if (hashRequests)
                        {
                            header.token = CalcHashString(args.serverDir + simpleName) +
                                CalcHashString(fileChunk) + CalcHashString(offset.ToString());
                            header.tokenLen = header.token.Length.ToString();
                        }
                        else
                        {
                            header.token = "";
                            header.tokenLen = "0";
                        }
                        fls.RequestHeaderValue = header;
                        fls.PutFile(args.serverDir + simpleName, fileChunk, offset);

                        if (autoSetChunkSize)
                        {
                            if (processingChunk % 16 == 0)
                                startTime = DateTime.Now;
                            else if (processingChunk % 16 == 1)
                            {
                                if (CalcAndSetChunkSize())
                                    fileChunk = new byte[chunkSize];
                            }
                        }

                        offset += bytesRead;
                        progressPercent = (int)((decimal)offset / fileSize * 100);
                        // Status is written only with dialogs on; there is no worker to report
                        // through on this path.
                        if (showDialogs)
                            transferForm.UpdateStatus(string.Format("{0} / {1} completed", FormatFileSize(offset),
                                FormatFileSize(fileSize)), progressPercent);
                    }
                    catch (WebException wex)
                    {
                        localFile.Position -= bytesRead;
                        if (++tryCnt >= maxRetries)
                        {
                            if (showDialogs)
                            {
                                string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                                if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                    MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                    tryCnt = 0;
                                else
                                {
                                    transferForm.UpdateStatus("Transfer failed", progressPercent);
                                    cancelTransfer = true;
                                    return (false);
                                }
                            }
                            else
                            {
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        localFile.Position -= bytesRead;	// not needing to retry from the start, but also to make code reusable
                        if (++tryCnt >= maxRetries)
                        {
                            if (showDialogs)
                            {
                                string msg = String.Format("Error transferring file: {0}\n{1}", simpleName, ex.Message);
                                if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                    MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                    tryCnt = 0;
                                else
                                {
                                    transferForm.UpdateStatus("Transfer failed", progressPercent);
                                    cancelTransfer = true;
                                    return (false);
                                }
                            }
                            else
                            {
                                cancelTransfer = true;
                                return (false);
                            }
                        }
                    }
                    processingChunk++;
                } while ((bytesRead > 0) && (!cancelTransfer));
                localFile.Close();
            }
            finally
            {
                if (localFile != null)
                    localFile.Dispose();
            }

            bool status = true;
            if ((hashFileAfterCompletion) && (!cancelTransfer))
                status = CheckRemoteHash(args.serverDir + simpleName, fn);

            if (cancelTransfer)
            {
                try
                {
                    PrivateDeleteFile(simpleName, args.serverDir);
                }
                catch
                {
                }
                return (false);
            }
            else
            {
                // On success the handler is detached, the progress thread stopped and the field
                // cleared, as in the synchronous download.
                if (showDialogs)
                {
                    if (!cancelTransfer)
                        transferForm.UpdateStatus("Transfer complete", 100);
                    transferForm.formEvent -= new TransferFormEvent(TransferForm_formEvent);
                    progressThread.Abort();
                    transferForm = null;
                }
                return (status);
            }
        }

        //****************************************************************************************//
        //Function used to request the server directory contents
        //****************************************************************************************//
        private FileData[] PrivateListFiles(string dir, bool status)
        {
            //Build web service & header objects
            FileServices fls = new FileServices();

            // Removes one trailing backslash, so the folder is sent and hashed as "docs" rather
            // than "docs\"; an empty dir stays empty.
            if (dir.Length > 0)
            {
                int indx = dir.LastIndexOf('\\');
                if (dir.Length - 1 == indx)
                    dir = dir.Remove(indx);
            }
            status = false;	//Used to track success/failure below
            WebFileData[] files;
            // fdata stays null until a reply passes every check, which keeps the retry loop going.
            // An empty folder yields a zero-length array, which ends it.
            FileData[] fdata = null;	    //Tranfer data format

            RequestHeader hdr = new RequestHeader();
            hdr.userName = "Client";
            hdr.password = "ListServerFiles";
            if (hashRequests)
            {
                // The request token is the MD5 of the folder name after the backslash was removed.
                hdr.token = CalcHashString(dir);
                hdr.tokenLen = hdr.token.Length.ToString();
            }
            else
            {
                hdr.token = "";
                hdr.tokenLen = "0";
            }
            int tryCnt = 0;
            do
            {
                try
                {
                    fls.RequestHeaderValue = hdr;
                    files = fls.ListFiles(dir);
                    hdr = fls.RequestHeaderValue;
                    if ((hdr.password == null) || (hdr.userName == null) ||
                        (hdr.userName != "Server") || (hdr.password != "ReplyServerFileList"))
                        throw new Exception("Reply User/ Returned password did not validate");
                    if (hashRequests)
                    {
                        // The listing hash covers each entry's access date, name and size, joined
                        // in reply order, so changing or reordering any entry fails the check.
                        StringBuilder sb = new StringBuilder();
                        foreach (WebFileData f in files)
                        {
                            sb.Append(f.accessdate);
                            sb.Append(f.filename);
                            sb.Append(f.filesize);
                        }
                        if (hdr.token != CalcHashString(sb.ToString()))
                            throw new Exception("Returned hash code does not match");
                    }
                    //Convert service file date objects to WebFileTransfer file data format
                    fdata = new FileData[files.Length];
                    FileData fd;

                    // Copies each service entry into the public FileData type returned to callers.
                    for (int i = 0; i < files.Length; i++)
                    {
                        fd = new FileData();
                        fd.filename = files[i].filename;
                        fd.filesize = files[i].filesize;
                        fd.accessdate = files[i].accessdate;
                        fdata[i] = fd;
                    }
                }
                catch (WebException wex)
                {
                    // Without dialogs the final failure throws; with dialogs, Cancel returns null,
                    // which ListFiles passes on to its caller.
                    if (++tryCnt >= maxRetries)
                    {
                        string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                        if (showDialogs)
                        {
                            if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                                return (null);
                        }
                        else
                            throw new Exception(wmsg);
                    }
                }
                catch (Exception g)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        string msg = String.Format("Failed to retrieve file list\n{0}", g.Message);
                        if (showDialogs)
                        {
                            if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                                return (null);
                        }
                        else
                            throw new Exception(msg);
                    }
                }
            } while (fdata == null);

            status = true;
            return (fdata);
        }

        //****************************************************************************************//
        //Function used to delete a file on the server
        //****************************************************************************************//
        private bool PrivateDeleteFile(string filename, string dir)
        {
            //Build web service & header objects
            FileServices fls = new FileServices();
            RequestHeader header = new RequestHeader();
            // Unlike the listing, the folder gets a trailing backslash before the name is joined:
            // "up" and "a.txt" give "up\a.txt".
            if ((dir.Length > 0) && (dir.Length - 1 != dir.LastIndexOf('\\')))
                dir += "\\";
            filename = dir + filename;

            //Delete the file
            header.userName = "Client";
            header.password = "DeleteServerFile";
            if (hashRequests)
            {
                header.token = CalcHashString(filename);
                header.tokenLen = header.token.Length.ToString();
            }
            else
            {
                header.token = "";
                header.tokenLen = "0";
            }
            bool fstatus = false;
            int tryCnt = 0;
            // Any call that returns leaves through break, whatever its result, and the service's
            // boolean is returned as is; only exceptions keep the loop going.
            do
            {
                try
                {
                    fls.RequestHeaderValue = header;
                    fstatus = fls.DeleteFile(filename);
                    break;
                }
                catch (WebException wex)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                        if (showDialogs)
                        {
                            if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                                return (false);
                        }
                        else
                            throw new Exception(wmsg);
                    }
                }
                catch (Exception e2)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        string msg = String.Format("File deletion failed.\n{0}", e2.Message);
                        if (showDialogs)
                        {
                            if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                                return (false);
                        }
                        else
                            throw new Exception(msg);
                    }
                }
            } while (!fstatus);
            return (fstatus);
        }

        private bool CheckRemoteHash(string remoteFile, string localFullFilePath)
        {
            //Build web service & header objects
            FileServices fls = new FileServices();
            RequestHeader header = new RequestHeader();

            //Get Remote File Hash Code for Complare Step
            string remoteFileHash = "";
            // Posted at 99 % so the bar stays short of complete until the hash result arrives.
            bkgndWorker.ReportProgress(99, "Checking file hash...");

            //Check local file hash
            localFileToHash = localFullFilePath;
            // An earlier hash or ping thread still running is stopped before hashThread is reused
            // for this file.
            if ((hashThread != null) && (hashThread.IsAlive))
                hashThread.Abort();
            hashThread = new Thread(CheckLocalFileHash);
            // Local hashing runs in parallel with the server request, so both ends hash at the
            // same time.
            hashThread.Start();

            //Get file hash from remote server
            int tryCnt = 0;
            do
            {
                fls.RequestHeaderValue = header;
                header.userName = "Client";
                header.password = "HashServerFile";
                if (hashRequests)
                {
                    header.token = CalcHashString(remoteFile);
                    header.tokenLen = header.token.Length.ToString();
                }
                else
                {
                    header.token = "";
                    header.tokenLen = "0";
                }
                try
                {
                    // The hash call alone gets a 10-minute timeout, which is set back to 30
                    // seconds once it returns.
                    fls.Timeout = 10 * 60 * 1000;	//Set timeout to 10 minutes
                    fls.RequestHeaderValue = header;
                    remoteFileHash = fls.CheckFileHash(remoteFile);
                    header = fls.RequestHeaderValue;
                    fls.Timeout = 30 * 1000;
                    if ((header.userName == null) || (header.password == null) ||
                        (header.userName != "Server") || (header.password != "ReplyHashServerFile"))
                        throw new Exception("Returned Username/ Password do not match");
                    // The reply token must be the MD5 of the returned hash string itself.
                    if (hashRequests)
                        if ((header.token == null) || (header.token != CalcHashString(remoteFileHash)))
                            throw new Exception("Returned hash code does not match");
                }
                catch (WebException wex)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        string wmsg = "Error Accessing Web. Your internet connection may be unavailable";
                        if (showDialogs)
                        {
                            if (MessageBox.Show(wmsg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                                return (false);
                        }
                        else
                            throw new Exception(wmsg);
                    }
                }
                catch (Exception g)
                {
                    if (++tryCnt >= maxRetries)
                    {
                        string msg = String.Format("Failed to retrieve remote file hash code" + "\n{0}", g.Message);
                        if (showDialogs)
                        {
                            if (MessageBox.Show(msg, "Error", MessageBoxButtons.RetryCancel,
                                MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.Retry)
                                tryCnt = 0;
                            else
                                return (false);
                        }
                        else
                            throw new Exception(msg);
                    }
                }
            } while ((remoteFileHash == "") && (!cancelTransfer));
            // Join makes localFileHash final before the comparison. It also waits when the loop
            // ended because of a cancel.
            hashThread.Join();
            // A mismatch turns an otherwise finished transfer into a cancelled one, so the caller
            // deletes the copy and TransferSuccess reads false.
            if (!cancelTransfer)    //Successful transfer
                if (localFileHash != remoteFileHash)
                {
                    if (showDialogs)
                        MessageBox.Show("Local file and remote file hash strings do not match",
                            "File Transfer Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    cancelTransfer = true;
                    return (false);
                }
            return (true);
        }

        /// <summary>
        /// Selects the routine in bkgndWorker_DoWork; WorkerArgs starts as Download until an entry
        /// point sets it.
        /// </summary>
        private enum FileDirection { Upload, Download }

        public delegate void ProgressHandler(IWin32Window frm, bool e);
    }
}
