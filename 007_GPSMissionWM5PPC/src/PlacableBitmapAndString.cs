using System.Drawing;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// A placable bitmap consists of the actual bitmap and its placement in a container.
	/// </summary>
	public struct PlacableBitmap
	{
		/// <summary>
		/// The bitmap.
		/// </summary>
		public Bitmap bmp;

		/// <summary>
		/// Topmost pixel for placement.
		/// </summary>
		public int top;
		
		/// <summary>
		/// Leftmost pixel for placement.
		/// </summary>
		public int left;
	}

	/// <summary>
	/// A placable string consists of the actual string, a font, and its placement in a container.
	/// </summary>
	public struct PlacableString
	{
		/// <summary>
		/// The string.
		/// </summary>
		public string str;

		/// <summary>
		/// The font.
		/// </summary>
		public Font font;
		
		/// <summary>
		/// Topmost pixel for placement.
		/// </summary>
		public int top;
		
		
		/// <summary>
		/// Leftmost pixel for placement.
		/// </summary>
		public int left;
	}

}
