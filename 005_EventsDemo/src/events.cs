/*
 * Demonstrates a custom event: a form handler creates a source and a sink, subscribes the sink's
 * method, then fires the event three times, each firing showing a message box. The source keeps
 * its subscribers in a private delegate field that explicit add and remove accessors update.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

public delegate void NumberChangedDelegate( int num ) ;

public class MySource
{
	private NumberChangedDelegate onnum ;

	public event NumberChangedDelegate m_OnNumberEvent
	{
		// Synchronized locks the instance, so concurrent subscribe or unsubscribe calls cannot
		// lose updates to onnum.
		[ System.Runtime.CompilerServices.MethodImpl ( System.Runtime.CompilerServices.MethodImplOptions.Synchronized ) ]
		add { 
			onnum += value ; 
		}
		[ System.Runtime.CompilerServices.MethodImpl ( System.Runtime.CompilerServices.MethodImplOptions.Synchronized ) ]
		remove { 
			onnum -= value ; 
		}
	}
	public void FireEvent( int num )
	{
		// Invokes every subscriber in the order added, so at least one must be subscribed first.
		onnum ( num ) ;
	}
}

public class MySink
{
	public void OnNumberChanged ( int num )
	{
		MessageBox.Show ( "New value is " + num, "MySink.OnNumberChanged" ) ;
	}
}			

namespace EventsDemo
{
	public partial class Form1 : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button m_Button;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public Form1()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

		}
		protected override void Dispose( bool disposing )
		{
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
			Application.Run(new Form1());
		}

		/// <summary>
		/// A fresh source and sink per call means subscriptions never accumulate; the modal boxes
		/// appear one after another showing 1, 2, then 3.
		/// </summary>
		private void OnPublish( object sender, System.EventArgs e)
		{
			MySource s = new MySource() ;
			MySink k = new MySink() ;
			s.m_OnNumberEvent += new NumberChangedDelegate ( k.OnNumberChanged ) ;
			s.FireEvent ( 1 ) ;
			s.FireEvent ( 2 ) ;
			s.FireEvent ( 3 ) ;
		}
	}
}
