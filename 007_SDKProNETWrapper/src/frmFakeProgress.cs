/*
 * Shows a borderless, topmost form whose progress bar cycles from 1 to 10, one step per second,
 * for as long as DoWork stays true, so the bar tracks time and not real work. Load sets the bar's
 * range and starts the background worker, and the worker sends each value change to the UI thread
 * with Invoke. Closing the form asks the worker to cancel, and the loop checks for that after
 * every step. Callers must set DoWork to true before the form loads, or the loop ends at once.
 */
using System;
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;

namespace SDKProNETWrapper
{
    public partial class frmFakeProgress : Form
    {
        public frmFakeProgress()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Obtiene o establece un valor que indica si el ciclo de progreso debe seguir ejecutandose.
        /// </summary>
        public bool DoWork { get; set; }

        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            // Activate must run on the UI thread, so it goes through Invoke to bring the form to
            // the front.
            this.Invoke((MethodInvoker)delegate { this.Activate(); });

            // Each pass is one cycle from 1 to 10. The loop stops when a caller sets DoWork to
            // false or when cancellation sets it to false.
            while (DoWork)
            {
                for (int i = 1; i <= 10; i++) 
                {
                    System.Windows.Forms.Application.DoEvents();

                    bool updated = false;
                    this.Invoke((MethodInvoker)delegate
                    {
                        // Load sets the range to 1–10, so every i passes this check and each step
                        // sleeps. For example, i=10 sets Value to 10 and the next pass starts
                        // again at 1.
                        if (i <= this.progressBar1.Maximum)
                        {
                            this.progressBar1.Value = i;
                            updated = true;
                        }
                    });

                    if (updated)
                    {
                        Thread.Sleep(1000);
                    }

                    // Cancellation is checked only after the sleep, so a close is noticed up to
                    // about a second later.
                    if (backgroundWorker1.CancellationPending)
                    {
                        e.Cancel = true;
                        DoWork = false;
                        break;
                    }

                }

            }
        }

        private void frmFakeProgress_Load(object sender, EventArgs e)
        {
            backgroundWorker1.WorkerReportsProgress = true;
            backgroundWorker1.WorkerSupportsCancellation = true;

            this.progressBar1.Minimum = 1;
            this.progressBar1.Maximum = 10;

            Form.CheckForIllegalCrossThreadCalls = false;

            backgroundWorker1.RunWorkerAsync();

        }

        /// <summary>
        /// This only requests cancellation and does not wait for the worker to finish.
        /// </summary>
        private void frmFakeProgress_FormClosing(object sender, FormClosingEventArgs e)
        {
            backgroundWorker1.CancelAsync();
        }
    }
}
