namespace AsynchEvents
{
    public partial class ClientForm
    {
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.SynchEvent = new System.Windows.Forms.Button();
            this.AsynchEvent = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // SynchEvent
            // 
            this.SynchEvent.Location = new System.Drawing.Point(24, 24);
            this.SynchEvent.Name = "SynchEvent";
            this.SynchEvent.Size = new System.Drawing.Size(120, 32);
            this.SynchEvent.TabIndex = 0;
            this.SynchEvent.Text = "Synch Event";
            this.SynchEvent.Click += new System.EventHandler(this.SynchEvent_Click);
            // 
            // AsynchEvent
            // 
            this.AsynchEvent.Location = new System.Drawing.Point(160, 24);
            this.AsynchEvent.Name = "AsynchEvent";
            this.AsynchEvent.Size = new System.Drawing.Size(120, 32);
            this.AsynchEvent.TabIndex = 1;
            this.AsynchEvent.Text = "Asynch Event";
            this.AsynchEvent.Click += new System.EventHandler(this.AsynchEvent_Click);
            // 
            // ClientForm
            // 
            this.ClientSize = new System.Drawing.Size(304, 80);
            this.Controls.AddRange(new System.Windows.Forms.Control[] { this.SynchEvent, this.AsynchEvent });
            this.Name = "ClientForm";
            this.ResumeLayout(false);
        }
    }
}
