namespace EventSig
{
	public partial class EventSigForm
	{
		private void InitializeComponent()
		{
			this.m_FireButton = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// m_FireButton
			// 
			this.m_FireButton.Location = new System.Drawing.Point(24, 24);
			this.m_FireButton.Name = "m_FireButton";
			this.m_FireButton.Size = new System.Drawing.Size(120, 32);
			this.m_FireButton.TabIndex = 0;
			this.m_FireButton.Text = "Fire Event";
			this.m_FireButton.Click += new System.EventHandler(this.m_FireButton_Click);
			// 
			// EventSigForm
			// 
			this.ClientSize = new System.Drawing.Size(168, 80);
			this.Controls.Add(this.m_FireButton);
			this.Name = "EventSigForm";
			this.Text = "Event Signature";
			this.ResumeLayout(false);
		}
	}
}
