using System;
using System.Windows.Forms;

namespace CSSampleAppsPPC
{
	/// <summary>
	/// Summary description for Program.
	/// </summary>
	static class Program
	{
		/// <summary>
		/// Entry point. Shows the Startup form, not the truck map directly.
		/// </summary>
		[MTAThread]
		static void Main()
		{            
			Application.Run(new Startup());
		}
	}
}
