/*
 * Shows the received number in a message box captioned with the hash code of the thread it runs
 * on.
 */
using System.Windows.Forms;
using System.Threading;

namespace AsynchEvents
{
    public class MySink
    {
        public void OnNumberChanged(int num)
        {
            string s = "Sink is on thread ";
            s += Thread.CurrentThread.GetHashCode().ToString();
            MessageBox.Show("OnNumberChanged. New value is " + num.ToString(), s);
        }
    }
}
