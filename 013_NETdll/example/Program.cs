using System;
using NETdll;

// Calls both classes of NETdll the way a client does and prints what comes back.
class Program
{
	static void Main()
	{
		NETclass first = new NETclass();
		first.MyEvent += () => Console.WriteLine("NETclass raised MyEvent");
		Console.WriteLine("NETclass: " + first.GetString() + ", " + first.GetNumber());
		first.RaiseTheEvent();

		NETclass2 second = new NETclass2();
		second.add_MyEvent(() => Console.WriteLine("NETclass2 raised MyEvent"));
		Console.WriteLine("NETclass2: " + second.GetString() + ", " + second.GetNumber());
		second.RaiseTheEvent();
	}
}
