/*
 * xUnit tests of the event and delegate samples. Each sample form is shown and its button is
 * clicked with PerformClick, and Boxes collects the message boxes that the click opens.
 * AsynchEvents' asynchronous firing, the Startup of the Part009 assembly and both NETdll classes
 * are called directly.
 */
extern alias Part009;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

public class EventTests
{
	[Fact]
	public void AsynchEventsFireAsynchDeliversEachSubscriberOnAnotherThread()
	{
		var source = new AsynchEvents.MySource();
		var threads = new List<int>();
		var done = new CountdownEvent(2);
		AsynchEvents.NumberChangedDelegate handler = n =>
		{
			// The value goes in the thousands and the thread id below them, so one list holds
			// both; n = 3 on thread 12 gives 3012, which works while thread ids stay below 1000.
			lock (threads) threads.Add(n * 1000 + Thread.CurrentThread.ManagedThreadId);
			done.Signal();
		};
		source.OnNumberEvent += handler;
		// The same handler is added twice, so two deliveries are expected, and the countdown
		// starts at 2.
		source.OnNumberEvent += handler;
		source.FireAsynch(3);
		Assert.True(done.Wait(10000));
		Assert.Equal(2, threads.Count);
		// Neither delivery may have run on the test's own thread, whose entry would be 3000 plus
		// that thread's id.
		Assert.All(threads, t => Assert.NotEqual(3000 + Thread.CurrentThread.ManagedThreadId, t));
		Assert.All(threads, t => Assert.Equal(3, t / 1000));
	}

	// Runs a click or a start on this thread and reads each message box that it opens, in order, as
	// "caption: message", closing each one.
	private static List<string> Boxes(Action action)
	{
		var boxes = new List<string>();
		var seen = new HashSet<Form>();
		// The message box's form type and its text field are non-public members looked up by name,
		// so Boxes depends on a Windows Forms implementation that has them.
		var boxForm = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic);
		var message = boxForm.GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
		using (var watch = new System.Windows.Forms.Timer { Interval = 100 })
		{
			watch.Tick += (s, e) =>
			{
				// Tick runs while a box's modal loop is pumping messages; seen.Add returns false
				// for a box that has already been read and is still closing.
				foreach (var box in Application.OpenForms.Cast<Form>().Where(f => boxForm.IsInstanceOfType(f) && seen.Add(f)).ToArray())
				{
					boxes.Add(box.Text + ": " + message.GetValue(box));
					box.Close();
				}
			};
			watch.Start();
			// The action runs on this thread, and each box blocks it until the timer closes that
			// box, so the boxes are collected in the order they opened.
			action();
		}
		return boxes;
	}

	[Fact]
	public void AsynchEventsSynchEventShowsOneBoxOnTheFormsThread()
	{
		using (var form = new AsynchEvents.ClientForm())
		{
			form.Show();
			var boxes = Boxes(() => ((Button)form.Controls["SynchEvent"]).PerformClick());
			// The form title carries its thread, and the expected caption is that title with Sink
			// in place of Main Form; for example, "Main Form is on thread 1" becomes "Sink is on
			// thread 1".
			Assert.StartsWith("Main Form is on thread ", form.Text);
			Assert.Equal(new[] { form.Text.Replace("Main Form", "Sink") + ": OnNumberChanged. New value is 3" }, boxes);
		}
	}

	[Fact]
	public void DelegatesDemoUseDelegateRunsTheChainThenWithoutTheLastCopy()
	{
		using (var form = new DelegatesDemo.Form1())
		{
			form.Show();
			// The first call, with 1 and 2, shows three boxes because SomeMethod2 runs twice; the
			// calls with 3 and 4 and with 2 and 4 show two boxes each.
			Assert.Equal(new[] {
				"MyClass.SomeMethod1: num1 = 1 num2 = 2", "MyClass.SomeMethod2: num1 = 1 num2 = 2", "MyClass.SomeMethod2: num1 = 1 num2 = 2",
				"MyClass.SomeMethod1: num1 = 3 num2 = 4", "MyClass.SomeMethod2: num1 = 3 num2 = 4",
				"MyClass.SomeMethod1: num1 = 2 num2 = 4", "MyClass.SomeMethod2: num1 = 2 num2 = 4" },
				Boxes(() => ((Button)form.Controls["UseDelegate"]).PerformClick()));
		}
	}

	[Fact]
	public void EventsDemoPublishShowsEachValue()
	{
		using (var form = new EventsDemo.Form1())
		{
			form.Show();
			Assert.Equal(new[] { "MySink.OnNumberChanged: New value is 1", "MySink.OnNumberChanged: New value is 2", "MySink.OnNumberChanged: New value is 3" },
				Boxes(() => ((Button)form.Controls["m_Button"]).PerformClick()));
		}
	}

	[Fact]
	public void EventSigFireEventShowsTheNumberOfClicks()
	{
		using (var form = new EventSig.EventSigForm())
		{
			form.Show();
			var fire = (Button)form.Controls["m_FireButton"];
			// The captions are empty, and the count carries on from one click to the next, so two
			// clicks give 1 and then 2.
			Assert.Equal(new[] { ": The new number is 1", ": The new number is 2" }, Boxes(() => { fire.PerformClick(); fire.PerformClick(); }));
		}
	}

	[Fact]
	public void EventAccessorsStartShowsTheFirstValue()
	{
		// Main is non-public and static, so it is found by reflection and invoked with no target
		// and no arguments.
		var main = typeof(Part009::Startup).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
		Assert.Equal(new[] { "MySink.OnNumberChanged: New value is 1" }, Boxes(() => main.Invoke(null, null)));
	}

	[Fact]
	public void NETclassAnswersAndRaisesMyEventToSubscribers()
	{
		var netClass = new NETdll.NETclass();
		// Raising the event before anyone subscribes must not throw, and that raise is not
		// counted, so raised ends at 1.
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
		// The handler is added and removed through add_MyEvent and remove_MyEvent, so the second
		// raise reaches no one.
		NETdll._NETclass.MyEventEventHandler handler = () => raised++;
		netClass.add_MyEvent(handler);
		netClass.RaiseTheEvent();
		netClass.remove_MyEvent(handler);
		netClass.RaiseTheEvent();
		Assert.Equal(1, raised);
	}
}
