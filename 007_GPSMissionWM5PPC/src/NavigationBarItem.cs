/*
 * Holds one navigation bar entry's label, an arbitrary payload value and a background bitmap, plus
 * the delegate type that reports the current entry.
 */
using System.Drawing;

namespace GPSMissionWM5PPC
{
	public struct NavigationBarItem
	{
		public string Text;
		public object Value;
		public Bitmap Background;

		public NavigationBarItem(string text, object value, Bitmap background)
		{
			this.Text = text;
			this.Value = value;
			this.Background = background;
			


		}
	}

	#region EventHandler
	public delegate void NavigationBarChangedHandler(NavigationBarItem current);
	#endregion
}
