extern alias Part009;
using System;
using System.Collections.Generic;
using System.Threading;
using Xunit;

public class EventTests
{
	[Fact]
	public void AsynchEventsFireSynchDeliversOnTheCallingThread()
	{
		var source = new AsynchEvents.MySource();
		int seen = 0, thread = 0;
		source.OnNumberEvent += n => { seen = n; thread = Thread.CurrentThread.ManagedThreadId; };
		source.FireSynch(3);
		Assert.Equal(3, seen);
		Assert.Equal(Thread.CurrentThread.ManagedThreadId, thread);
	}

	[Fact]
	public void AsynchEventsFireAsynchDeliversEachSubscriberOnAnotherThread()
	{
		var source = new AsynchEvents.MySource();
		var threads = new List<int>();
		var done = new CountdownEvent(2);
		AsynchEvents.NumberChangedDelegate handler = n =>
		{
			lock (threads) threads.Add(n * 1000 + Thread.CurrentThread.ManagedThreadId);
			done.Signal();
		};
		source.OnNumberEvent += handler;
		source.OnNumberEvent += handler;
		source.FireAsynch(3);
		Assert.True(done.Wait(10000));
		Assert.Equal(2, threads.Count);
		Assert.All(threads, t => Assert.NotEqual(3000 + Thread.CurrentThread.ManagedThreadId, t));
		Assert.All(threads, t => Assert.Equal(3, t / 1000));
	}

	[Fact]
	public void EventsDemoSourceDeliversEachValueToItsSubscriber()
	{
		var source = new MySource();
		var seen = new List<int>();
		source.m_OnNumberEvent += seen.Add;
		source.FireEvent(1);
		source.FireEvent(2);
		source.FireEvent(3);
		Assert.Equal(new[] { 1, 2, 3 }, seen);
	}

	[Fact]
	public void EventSigSourceHandsItselfAndTheArgumentToSubscribers()
	{
		var source = new EventSig.MySource();
		source.FireNewNumberEvent(EventArgs.Empty);
		object sender = null, args = null;
		source.m_NewNumberEvent += (s, e) => { sender = s; args = e; };
		source.FireNewNumberEvent(EventArgs.Empty);
		Assert.Same(source, sender);
		Assert.Same(EventArgs.Empty, args);
	}

	[Fact]
	public void EventAccessorsSourceRaisesOnlyWithASubscriber()
	{
		var source = new Part009::MySource();
		source.FireEvent(1);
		int seen = 0;
		source.NumberChangedEvent += n => seen = n;
		source.FireEvent(1);
		Assert.Equal(1, seen);
	}

	[Fact]
	public void NETclassAnswersAndRaisesMyEventToSubscribers()
	{
		var netClass = new NETdll.NETclass();
		netClass.RaiseTheEvent();
		int raised = 0;
		netClass.MyEvent += () => raised++;
		netClass.RaiseTheEvent();
		Assert.Equal("A string from .NET", netClass.GetString());
		Assert.Equal(42, netClass.GetNumber());
		Assert.Equal(1, raised);
	}

	[Fact]
	public void NETclass2RaisesThroughAddAndRemoveMyEvent()
	{
		var netClass = new NETdll.NETclass2();
		int raised = 0;
		NETdll._NETclass.MyEventEventHandler handler = () => raised++;
		netClass.add_MyEvent(handler);
		netClass.RaiseTheEvent();
		netClass.remove_MyEvent(handler);
		netClass.RaiseTheEvent();
		Assert.Equal(1, raised);
	}
}
