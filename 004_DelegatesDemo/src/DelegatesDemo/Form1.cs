/*
 * Opens a window whose handler chains MyClass methods into one multicast MyDelegate, invokes it,
 * removes one entry and invokes it again.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace DelegatesDemo
{
	/// <summary>
	/// Summary description for Form1.
	/// </summary>
	public partial class Form1 : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button UseDelegate;

		private System.ComponentModel.Container components = null;

		public Form1()
		{
			InitializeComponent();
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing && components != null )
				components.Dispose();
			base.Dispose( disposing );
		}

		[STAThread]
		static void Main() 
		{
			Application.Run(new Form1());
		}

		private void OnUseDelegate(object sender, System.EventArgs e)
		{
			// Combining onto null yields just the added delegate, so starting empty is fine.
			MyDelegate d = null;

			MyClass c = new MyClass();

			d += new MyDelegate(c.SomeMethod1);
			d += new MyDelegate(c.SomeMethod2);
			// SomeMethod2 now appears twice, so d(1,2) shows three message boxes in order.
			d += new MyDelegate(c.SomeMethod2);
			d(1,2);

			// Equal target and method match; only the last matching entry is removed, leaving one
			// SomeMethod2.
			d -= new MyDelegate(c.SomeMethod2);
			d(3,4);
			d(2,4);
		}
	}
}
