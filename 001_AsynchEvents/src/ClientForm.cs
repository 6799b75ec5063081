/*
 * A Windows form whose two buttons each wire a new MySink to a new MySource and fire the value 3,
 * one synchronously and one asynchronously; the title shows the UI thread's hash code for
 * comparison.
 */
using System;
using System.Windows.Forms;
using System.Threading;

namespace AsynchEvents
{
    public partial class ClientForm : System.Windows.Forms.Form
    {
        private System.ComponentModel.Container components;
        private System.Windows.Forms.Button SynchEvent;
        private System.Windows.Forms.Button AsynchEvent;

        public ClientForm()
        {
            InitializeComponent();

            string s = "Main Form is on thread ";
            s += Thread.CurrentThread.GetHashCode().ToString();

            this.Text = s;
        }

        public new void Dispose()
        {
            base.Dispose();
            components.Dispose();
        }

        protected void SynchEvent_Click(object sender, System.EventArgs e)
        {
            MySource source = new MySource();
            MySink sink = new MySink();

            // FireSynch calls the handler on this UI thread, so its message box shows before this
            // click handler returns.
            source.OnNumberEvent += new NumberChangedDelegate(sink.OnNumberChanged);
            source.FireSynch(3);
        }

        protected void AsynchEvent_Click(object sender, System.EventArgs e)
        {
            MySource source = new MySource();
            MySink sink = new MySink();

            // Subscribing twice puts two entries in the invocation list, so FireAsynch starts two
            // calls and two message boxes appear.
            source.OnNumberEvent += new NumberChangedDelegate(sink.OnNumberChanged);
            source.OnNumberEvent += new NumberChangedDelegate(sink.OnNumberChanged);
            source.FireAsynch(3);
        }

        public static void Main(string[] args)
        {
            Application.Run(new ClientForm());
        }
    }
}
