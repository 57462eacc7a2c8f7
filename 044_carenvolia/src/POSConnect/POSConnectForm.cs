/*
 * Runs a POSConnectProcessor inside a WinForms window. The form hooks the processor's activity and
 * transaction events in the constructor, calls Init when it loads and Shutdown when it closes.
 * When the interval is positive, a UI timer shuts the processor down and inits it again on each
 * tick, unless ActiveTransactions is above zero. Handlers may be raised on any thread, so they
 * write to the console directly and pass control updates through RunOnForm.
 */
#region References

using System;
using System.Drawing;
using System.Windows.Forms;

#endregion

namespace ca.renvolia.POSConnect
{
    /// <summary>
    /// The POSConnect window: starts the POS request listener, shows its activity and stops it on close.
    /// A listen interval (seconds, from /interval=) restarts the listener whenever it elapses with no request in progress.
    /// </summary>
    internal class POSConnectForm : Form
    {
        private readonly POSConnectProcessor _processor = new POSConnectProcessor();
        private readonly ListBox _activity = new ListBox { Dock = DockStyle.Fill, HorizontalScrollbar = true };
        private readonly Label _status = new Label { Dock = DockStyle.Bottom, Height = 20 };
        private readonly Timer _listenTimer = new Timer();
        private readonly int _listenSeconds;
        private int _transactions;

        public POSConnectForm(int seconds)
        {
            Text = "Renvolia POSConnect";
            ClientSize = new Size(640, 360);
            Controls.Add(_activity);
            Controls.Add(_status);

            _processor.OnNotifyActivty += Processor_OnNotifyActivity;
            _processor.OnTransactionReceived += Processor_OnTransactionReceived;
            _processor.VerboseLogging = POSConnectProcessor.DIAGNOSTICS || POSConnectProcessor.ForceTransLogging;

            _listenSeconds = seconds;
            // Example: seconds = 30 gives a 30000 ms tick. With zero or a negative value the
            // interval is left as it is, and OnLoad never starts the timer.
            if (seconds > 0)
                _listenTimer.Interval = seconds * 1000;
            _listenTimer.Tick += ListenTimer_Tick;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            _status.Text = _processor.Init() ? "Listening" : "Not listening";
            if (_listenSeconds > 0)
                _listenTimer.Start();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // The timer is stopped first so that no later tick can Init the processor again after
            // this Shutdown.
            _listenTimer.Stop();
            _processor.Shutdown();
            base.OnFormClosing(e);
        }

        private void ListenTimer_Tick(object sender, EventArgs e)
        {
            // A restart is skipped while a request is in progress. The next tick tries again, so a
            // busy listener is restarted at the first idle tick.
            if (POSConnectProcessor.ActiveTransactions > 0)
                return;
            // Shutdown comes before Init so the old listener is released before a new one is
            // started.
            _processor.Shutdown();
            _status.Text = _processor.Init() ? "Listening" : "Not listening";
        }

        private void Processor_OnNotifyActivity(string activityText, bool critical)
        {
            // The line is built once, so the console and the list show the same timestamp.
            // Example: a critical "Timeout" becomes "2024-01-02 10:00:00 * Timeout".
            string line = string.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", DateTime.Now, critical ? "* " : "", activityText);
            Console.WriteLine(line);
            RunOnForm(() =>
            {
                _activity.Items.Add(line);
                // The list keeps at most 1000 lines. Once the 1001st is added, the oldest one is
                // dropped.
                if (_activity.Items.Count > 1000)
                    _activity.Items.RemoveAt(0);
                // Scrolls so the newest line stays visible.
                _activity.TopIndex = _activity.Items.Count - 1;
            });
        }

        private void Processor_OnTransactionReceived()
        {
            _transactions++;
            RunOnForm(() => _status.Text = string.Format("Listening - {0} request(s) received", _transactions));
        }

        private void RunOnForm(Action action)
        {
            // An event that arrives before the window handle exists, or after disposal, is dropped
            // for the window. The console line has already been written.
            if (IsDisposed || !IsHandleCreated)
                return;
            // BeginInvoke queues the update without waiting, so the thread that raised the event
            // is not held up by the UI.
            if (InvokeRequired)
                BeginInvoke(action);
            else
                action();
        }
    }
}
