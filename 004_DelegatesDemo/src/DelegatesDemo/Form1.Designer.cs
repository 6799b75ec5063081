namespace DelegatesDemo
{
	public partial class Form1
	{
		private void InitializeComponent()
		{
			this.UseDelegate = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// UseDelegate
			// 
			this.UseDelegate.Location = new System.Drawing.Point(24, 24);
			this.UseDelegate.Name = "UseDelegate";
			this.UseDelegate.Size = new System.Drawing.Size(120, 32);
			this.UseDelegate.TabIndex = 0;
			this.UseDelegate.Text = "Use Delegate";
			this.UseDelegate.Click += new System.EventHandler(this.OnUseDelegate);
			// 
			// Form1
			// 
			this.ClientSize = new System.Drawing.Size(168, 80);
			this.Controls.Add(this.UseDelegate);
			this.Name = "Form1";
			this.Text = "Delegates Demo";
			this.ResumeLayout(false);
		}
	}
}
