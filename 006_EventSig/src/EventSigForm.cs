using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace EventSig
{
	/// <summary>
	/// Main form of the event demonstration.
	/// </summary>
	public partial class EventSigForm : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button m_FireButton;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public EventSigForm()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Managed components are released only on an explicit Dispose; from a finalizer they
			// may already have been collected.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main() 
		{
			// Run blocks, pumping messages until this form closes.
			Application.Run(new EventSigForm());
		}

		private int m_FireCount;

		private void m_FireButton_Click(object sender, System.EventArgs e)
		{
			MySource source = new MySource();
			MySink sink = new MySink();
			source.m_NewNumberEvent += new EventHandler(sink.OnNewNumber);
			NewNumberArg arg = new NewNumberArg();
			arg.num = ++m_FireCount;
			source.FireNewNumberEvent(arg);
		}
	}
}
