using System.Windows.Forms;

public delegate void MyDelegate(int num);

// This sample demonstrates defining event accessors (add and remove).
public class MySource
{
    /// <summary>
    /// The public event's add and remove go through this backing field, so subscribers never touch
    /// the field itself. Derived classes can reach it directly.
    /// </summary>
    protected event MyDelegate m_NumberChangedEvent;

    // Provide a public interface for adding and removing
    // event handler methods.
    public event MyDelegate NumberChangedEvent
    {
        // Called whenever the event is hooked up. value is the
        // delegate that the subscriber has passed in.
        add
        {
            m_NumberChangedEvent += value;
        }
        // Called whenever the event is unhooked.
        remove
        {
            m_NumberChangedEvent -= value;
        }
    }

    public void FireEvent(int num)
    {
        // Raise the event if not null
        if (m_NumberChangedEvent != null)
        {
            // Subscribers are called in the order they were added. An exception from one stops the
            // rest.
            m_NumberChangedEvent(num);
        }
    }
}

public class MySink
{
    public void OnNumberChanged(int num)
    {
        MessageBox.Show("New value is " + num, "MySink.OnNumberChanged");
    }
}

public class Startup
{
    private static void Main()
    {
        MySource Source = new MySource();
        MySink Sink = new MySink();
        
        // FireEvent runs with no handler attached if this subscription is dropped, and then
        // nothing is shown.
        Source.NumberChangedEvent += new MyDelegate(Sink.OnNumberChanged);
        Source.FireEvent(1);
    }
}
