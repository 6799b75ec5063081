/*
 * Gives a second COM-visible class the same three methods, with its interface _NETclass declared
 * as dual and its event source NETclassEvents named by string. The MyEvent add and remove
 * accessors are written as plain special-name methods instead of an event declaration.
 */
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace NETdll
{
	[ComSourceInterfaces("NETdll.NETclassEvents")]
	[ClassInterface(ClassInterfaceType.None)]
	public class NETclass2 : _NETclass
	{
		private _NETclass.MyEventEventHandler MyEventEvent;

		[MethodImpl(MethodImplOptions.Synchronized)]
		[SpecialName]
		public virtual void add_MyEvent(_NETclass.MyEventEventHandler obj)
		{
			MyEventEvent += obj;
		}

		[MethodImpl(MethodImplOptions.Synchronized)]
		[SpecialName]
		public virtual void remove_MyEvent(_NETclass.MyEventEventHandler obj)
		{
			MyEventEvent -= obj;
		}

		public string GetString()
		{
			return "A string from .NET";
		}

		public int GetNumber()
		{
			return 42;
		}

		public void RaiseTheEvent()
		{
			// Handlers run on the calling thread; a null field means none are attached.
			if (MyEventEvent != null)
			{
				MyEventEvent();
			}
		}
	}

	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface NETclassEvents
	{
		void MyEvent();
	}

	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface _NETclass
	{
		string GetString();

		int GetNumber();

		void RaiseTheEvent();

		public delegate void MyEventEventHandler();
	}
}
