/*
 * Shows a transfer's progress window with a title, a status label and a percentage bar, and passes
 * Cancel, Pause and Resume button presses to subscribers through formEvent. UpdateTitle,
 * UpdateStatus and CloseWithDelay may be called from any thread. Each one re-calls itself on the
 * form's thread through Invoke before it touches controls.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;

namespace TeldeVan.Comm.WebFile
{
    public enum FormButton
    {
        Cancel,
        Pause,
        Resume
    }

    public delegate void TransferFormEvent( FormButton buttonPressed );
    
    public class TransferForm : Form
    {
        public event TransferFormEvent formEvent;

        private IContainer components;
        private Panel pnlTransfer;
        private ProgressBar prgFileProgress;
        private Button btnStop_Resume;
        private Label lblProgress;
        private BackgroundWorker bkgrndWorker;
        private Button btnCancel;
        
        public TransferForm( string text )
        {
            InitializeComponent();
            // This is set after InitializeComponent so that it replaces the designer's default
            // title.
            Text = text;
            //
            // Don't want C# to complain about asyn calls across UI (form) thread.
            //
            CheckForIllegalCrossThreadCalls = false;
        }
        
        private void btnCancel_Click( object sender, EventArgs e )
        {
            // This raises the event without a null check, so a subscriber must be attached before
            // the button is clicked.
            formEvent( FormButton.Cancel );
        }

        private void btnStop_Resume_Click( object sender, EventArgs e )
        {
            // The button caption holds the pause state. "&Pause" means the transfer is running, so
            // a click switches the caption to "&Resume" and reports Pause.
            if(btnStop_Resume.Text == "&Pause" )
            {
                btnStop_Resume.Text = "&Resume";
                
                formEvent( FormButton.Pause);
                this.Refresh();  // Force the caption repaint.
            }
            else
            {
                btnStop_Resume.Text = "&Pause";

                formEvent( FormButton.Resume );
                this.Refresh();  // Force the caption repaint.
            }
        }

        private delegate void UpdateTitleCallback(string msg);
        public void UpdateTitle(string msg)
        {
            // The progress bar lives on the form's thread, so it answers for the whole form.
            // Invoke is synchronous, so a worker caller waits until the update is done.
            if (this.prgFileProgress.InvokeRequired)
            {
                UpdateTitleCallback d = new UpdateTitleCallback(UpdateTitle);
                this.Invoke(d, new object[] { msg });
            }
            else
            {
                Text = msg;
                Refresh();
            }
        }

        private delegate void UpdateStatusCallback(string msg, int percentComplete);
        public void UpdateStatus( string msg, int percentComplete )
        {
            if (this.prgFileProgress.InvokeRequired)
            {
                UpdateStatusCallback d = new UpdateStatusCallback(UpdateStatus);
                this.Invoke(d, new object[] { msg, percentComplete });
            }
            else
            {
                lblProgress.Text = msg;
                // The bar keeps its default 0–100 range, so percentComplete must lie in 0..100 or
                // the assignment throws. For example, 50 fills half the bar.
                prgFileProgress.Value = percentComplete;
                Refresh();
            }
        }

        private delegate void CloseWithDelayCallback(int delay);
        public void CloseWithDelay(int delay)
        {
            if (this.prgFileProgress.InvokeRequired)
            {
                CloseWithDelayCallback d = new CloseWithDelayCallback(CloseWithDelay);
                this.Invoke(d, new object[] { delay });
            }
            else
            {
                // The sleep (in milliseconds) runs on the UI thread, so the form stops repainting
                // and any invoking caller stays blocked until it closes.
                Thread.Sleep(delay);
                Close();
            }
        }

        /// <summary>
        /// Every close, including CloseWithDelay and the title bar button, reports Cancel to
        /// subscribers, if any are left.
        /// </summary>
        private void TransferForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (formEvent != null)
                formEvent( FormButton.Cancel );
        }

        protected override void Dispose( bool disposing )
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(TransferForm));
            this.pnlTransfer = new Panel();
            this.btnCancel = new Button();
            this.lblProgress = new Label();
            this.btnStop_Resume = new Button();
            this.prgFileProgress = new ProgressBar();
            this.bkgrndWorker = new BackgroundWorker();
            this.pnlTransfer.SuspendLayout();
            this.SuspendLayout();
            //
            // pnlTransfer
            //
            this.pnlTransfer.Controls.Add(this.btnCancel);
            this.pnlTransfer.Controls.Add(this.lblProgress);
            this.pnlTransfer.Controls.Add(this.btnStop_Resume);
            this.pnlTransfer.Controls.Add(this.prgFileProgress);
            this.pnlTransfer.Dock = DockStyle.Fill;
            this.pnlTransfer.Location = new Point(0, 0);
            this.pnlTransfer.Name = "pnlTransfer";
            this.pnlTransfer.Size = new Size(390, 101);
            this.pnlTransfer.TabIndex = 0;
            //
            // btnCancel
            //
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(217, 71);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = "&Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            //
            // lblProgress
            //
            this.lblProgress.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.lblProgress.AutoSize = true;
            this.lblProgress.BackColor = Color.Transparent;
            this.lblProgress.Location = new Point(35, 44);
            this.lblProgress.Name = "lblProgress";
            this.lblProgress.Size = new Size(65, 17);
            this.lblProgress.TabIndex = 4;
            this.lblProgress.Text = "Progress";
            //
            // btnStop_Resume
            //
            this.btnStop_Resume.Location = new Point(99, 71);
            this.btnStop_Resume.Name = "btnStop_Resume";
            this.btnStop_Resume.Size = new Size(75, 23);
            this.btnStop_Resume.TabIndex = 1;
            this.btnStop_Resume.Text = "&Pause";
            this.btnStop_Resume.UseVisualStyleBackColor = true;
            this.btnStop_Resume.Click += new EventHandler(this.btnStop_Resume_Click);
            //
            // prgFileProgress
            //
            this.prgFileProgress.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.prgFileProgress.Location = new Point(3, 11);
            this.prgFileProgress.Name = "prgFileProgress";
            this.prgFileProgress.Size = new Size(383, 23);
            this.prgFileProgress.Step = 100;
            this.prgFileProgress.Style = ProgressBarStyle.Continuous;
            this.prgFileProgress.TabIndex = 0;
            //
            // bkgrndWorker
            //
            this.bkgrndWorker.WorkerReportsProgress = true;
            this.bkgrndWorker.WorkerSupportsCancellation = true;
            //
            // TransferForm
            //
            this.AutoScaleDimensions = new SizeF(8F, 16F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(390, 101);
            this.Controls.Add(this.pnlTransfer);
            this.FormBorderStyle = FormBorderStyle.Fixed3D;
            this.Icon = (Icon)resources.GetObject("$this.Icon");
            this.MaximizeBox = false;
            this.Name = "TransferForm";
            this.StartPosition = FormStartPosition.Manual;
            this.Text = "WebTransferForm";
            this.FormClosing += new FormClosingEventHandler(this.TransferForm_FormClosing);
            this.pnlTransfer.ResumeLayout(false);
            this.pnlTransfer.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
