/*
 * Exposes a class to COM callers: the _NETclass interface carries GetString, GetNumber and
 * RaiseTheEvent under fixed DispIds, and __NETclass is the dispatch interface through which
 * MyEvent reaches COM event sinks when RaiseTheEvent fires it.
 */
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;

namespace NETdll
{
	[Guid(NETclass.ClassId)]
	[ComSourceInterfaces("NETdll.NETclass+__NETclass")]
	[ComClass(NETclass.ClassId, NETclass.InterfaceId, NETclass.EventsId)]
	[ClassInterface(ClassInterfaceType.None)]
	public class NETclass : NETclass._NETclass
	{
		public delegate void MyEventEventHandler();

		private MyEventEventHandler MyEventEvent;

		/// <summary>
		/// The Guid and ComClass attributes take their values from these three.
		/// </summary>
		internal const string ClassId = "E569C0D2-2839-44c2-98D6-4170F6A84A0F";
		internal const string InterfaceId = "A8AEA57C-0389-4a06-BCD0-E394327E881C";
		internal const string EventsId = "75E5292E-BE47-4eac-962E-6AD9DD0AEDD0";

		[Guid(InterfaceId)]
		public interface _NETclass
		{
			[DispId(1)]
			string GetString();

			[DispId(2)]
			int GetNumber();

			[DispId(3)]
			void RaiseTheEvent();
		}

		[Guid(EventsId)]
		[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
		public interface __NETclass
		{
			[DispId(1)]
			void MyEvent();
		}

		public virtual event MyEventEventHandler MyEvent
		{
			// Synchronized locks the instance during add and remove, so concurrent subscriptions
			// do not overwrite each other's handlers.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				MyEventEvent += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				MyEventEvent -= value;
			}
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
			// With no subscribers the delegate field is null, so the call is skipped and nothing
			// is raised.
			if (MyEventEvent != null)
			{
				MyEventEvent();
			}
		}
	}
}
