using System;
using System.Drawing;
using System.Windows.Forms;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Starts the program. An argument such as 480x640 gives the screen size (240x320 if none).
	/// </summary>
	public static class Program
	{
		[STAThread]
		public static void Main(string[] args)
		{
			Size screen = new Size(240, 320);
			if (args.Length > 0)
			{
				string[] size = args[0].Split('x');
				screen = new Size(int.Parse(size[0]), int.Parse(size[1]));
			}
			Application.Run(new MainForm(screen));
		}
	}
}
