using System;

namespace TextViewer1_Before
{
	/// <summary>
	/// Simple class used to demonstrate thread invocation.
	/// </summary>
	public class SimpleThread
	{
		public void RunThread()
		{
			// Output reaches a console only if the process has one attached.
			Console.WriteLine("This is from a thread launched by the TextViewer1 application.");
		}
	}
}
