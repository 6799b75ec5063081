using System;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

#region NewNumberArg type definition
/// <summary>
/// A custom event argument class to use with 
/// our event.
/// </summary>
class NewNumberArg : EventArgs
{
	public int num;
}
#endregion

namespace EventSig
{
	#region MySink type definition
	/// <summary>
	/// A sink is a class that handles events coming from
	/// a source event.  This class defines a sink with
	/// a single event handler.
	/// </summary>
	public class MySink	
	{
		/// <summary>
		/// Callers must pass a NewNumberArg; any other argument makes the cast throw.
		/// </summary>
		public void OnNewNumber(Object sender, EventArgs eventArgs)
		{
			// Convert the 'EventArgs' parameter to a custom
			// class - the one that handles a number - and
			// access the number.
			NewNumberArg newNum = (NewNumberArg) eventArgs;
			string s = newNum.num.ToString(); 
			// Display the new number (contained in the custom
			// event argument) to the user.
			MessageBox.Show("The new number is " + s);
		}
	}
	#endregion

	#region MySource type definition
	/// <summary>
	/// A source is a class that defines and raises an event.
	/// </summary>
	public class MySource
	{  
		private EventHandler m_NewNumberHandler;
		public event EventHandler m_NewNumberEvent
		{
			// Synchronized locks the instance, so concurrent subscribes and unsubscribes cannot
			// lose a handler while delegates are combined.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add 
			{                 
				m_NewNumberHandler += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				m_NewNumberHandler -= value;
			}
		}
		public void FireNewNumberEvent(EventArgs eventArgs)
		{
			// With no subscribers the delegate is null, and invoking it would throw.
			if (m_NewNumberHandler != null)
			{
				m_NewNumberHandler(this, eventArgs);
			}
		}
	}
	#endregion
}
