namespace EventsDemo
{
	public partial class Form1
	{
		private void InitializeComponent()
		{
			this.m_Button = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// m_Button
			// 
			this.m_Button.Location = new System.Drawing.Point(24, 24);
			this.m_Button.Name = "m_Button";
			this.m_Button.Size = new System.Drawing.Size(120, 32);
			this.m_Button.TabIndex = 0;
			this.m_Button.Text = "Publish";
			this.m_Button.Click += new System.EventHandler(this.OnPublish);
			// 
			// Form1
			// 
			this.ClientSize = new System.Drawing.Size(168, 80);
			this.Controls.Add(this.m_Button);
			this.Name = "Form1";
			this.Text = "Events Demo";
			this.ResumeLayout(false);
		}
	}
}
