/*
 * Keeps a NumberChangedDelegate chain and invokes it either directly on the caller's thread or
 * entry by entry asynchronously.
 */
using System;
using System.Runtime.CompilerServices;

namespace AsynchEvents
{
    public delegate void NumberChangedDelegate(int num);

    public class MySource
    {
        private NumberChangedDelegate onNumberEvent;
        public event NumberChangedDelegate OnNumberEvent
        {
            // Synchronized locks the instance, so concurrent add and remove calls don't lose
            // updates to the delegate field.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onNumberEvent += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onNumberEvent -= value;
            }
        }

        public void FireAsynch(int num)
        {
            Delegate[] delist = this.onNumberEvent.GetInvocationList();
            NumberChangedDelegate d;
            foreach (Delegate item in delist)
            {
                d = (NumberChangedDelegate)item;
                // BeginInvoke runs this entry on a thread-pool thread and returns without waiting,
                // so handlers can run concurrently.
                d.BeginInvoke(num, null, null);
            }
        }
        public void FireSynch(int num)
        {
            this.onNumberEvent(num);
        }
    }

}
