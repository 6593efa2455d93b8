using System.Drawing;

namespace Radar
{
	/// <summary>
	/// A symbol with one frame per bearing step, such as the radar's compass: frame i shows the
	/// symbol for the bearing i * 360 / frames.Length degrees. All frames have the same size.
	/// </summary>
	public class ProgressingSymbol
	{
		private Bitmap[] frames;

		public ProgressingSymbol(Bitmap[] frames)
		{
			this.frames = frames;
		}

		public int Width()
		{
			return frames[0].Width;
		}

		public int Height()
		{
			return frames[0].Height;
		}

		/// <summary>
		/// The frame for a bearing in whole degrees, taken modulo 360.
		/// </summary>
		public Bitmap GetSymbol(int degrees)
		{
			int normalized = ((degrees % 360) + 360) % 360;
			return frames[normalized * frames.Length / 360];
		}
	}
}
