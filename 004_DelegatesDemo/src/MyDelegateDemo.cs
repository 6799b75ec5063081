/*
 * Declares a two-int delegate and a class whose matching methods each show both numbers in a
 * message box captioned with the method's name.
 */
using System.Windows.Forms;

public delegate void MyDelegate(int num1, int num2);

public class MyClass
{
	public void SomeMethod1(int num1, int num2)
	{
		System.Windows.Forms.MessageBox.Show
			("num1 = "+num1.ToString() + " num2 = "+num2.ToString(),
			 "MyClass.SomeMethod1");
	}
	public void SomeMethod2(int num1, int num2)
	{
		System.Windows.Forms.MessageBox.Show
			("num1 = "+num1.ToString() + " num2 = "+num2.ToString(),
			 "MyClass.SomeMethod2");
	}
}
