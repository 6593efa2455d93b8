using System;
using ZalleRex;

namespace Radar
{
	/// <summary>
	/// A point on the radar relative to its centre, in pixels at the reference range: x to the
	/// east (right), y to the south (down). RotateAndScale turns it to the screen's heading and
	/// range. approxDist is the distance in metres from the radar's position, negative when
	/// unknown.
	/// </summary>
	public class ScreenPosition
	{
		/// <summary>
		/// How far the point of IntersectViewport stays inside the viewport edge, in pixels.
		/// </summary>
		private const int VIEWPORT_INSET = 3;

		public double x;
		public double y;
		public double approxDist;

		/// <summary>
		/// The centre of the radar.
		/// </summary>
		public ScreenPosition(IRadarDescriptor radar) : this(radar, 0, 0, false)
		{
		}

		/// <summary>
		/// A raw pixel offset from the centre. Every caller passes false for the flag, which
		/// changes nothing.
		/// </summary>
		public ScreenPosition(IRadarDescriptor radar, int x, int y, bool flag)
		{
			this.x = x;
			this.y = y;
		}

		/// <summary>
		/// The offset of pos from the radar's position, at (XPixels / 2) / RefRange pixels per
		/// metre. An unknown distance (either position invalid) gives the centre and a negative
		/// approxDist.
		/// </summary>
		public ScreenPosition(IRadarDescriptor radar, TemporaryPosition pos)
		{
			approxDist = radar.getPosition().GetValidDistanceInMeters(pos);
			if (approxDist >= 0)
			{
				double pixels = approxDist * (radar.getXPixels() / 2) / radar.getRefRange();
				double bearing = radar.getPosition().BearingTo(pos).ToRadians().Value;
				x = pixels * Math.Sin(bearing);
				y = -pixels * Math.Cos(bearing);
			}
		}

		private ScreenPosition(double x, double y, double approxDist)
		{
			this.x = x;
			this.y = y;
			this.approxDist = approxDist;
		}

		/// <summary>
		/// This point shifted by other; the distance stays this point's.
		/// </summary>
		public ScreenPosition Add(ScreenPosition other)
		{
			return new ScreenPosition(x + other.x, y + other.y, approxDist);
		}

		/// <summary>
		/// Rotates clockwise on the screen by the angle whose sine and cosine are given, then
		/// scales. With the negative heading this turns the view heading-up.
		/// </summary>
		public ScreenPosition RotateAndScale(double scale, double sin, double cos)
		{
			return new ScreenPosition((x * cos - y * sin) * scale, (x * sin + y * cos) * scale, approxDist);
		}

		/// <summary>
		/// Whether the point lies within the viewport of half-sizes centerX, centerY.
		/// </summary>
		public bool InViewport(int centerX, int centerY)
		{
			return Math.Abs(x) <= centerX && Math.Abs(y) <= centerY;
		}

		/// <summary>
		/// Where the line from the centre to this point leaves the viewport, a few pixels inside
		/// the edge so that a marker drawn there stays visible.
		/// </summary>
		public ScreenPosition IntersectViewport(int centerX, int centerY)
		{
			double factor = double.MaxValue;
			if (x != 0)
			{
				factor = (centerX - VIEWPORT_INSET) / Math.Abs(x);
			}
			if (y != 0)
			{
				factor = Math.Min(factor, (centerY - VIEWPORT_INSET) / Math.Abs(y));
			}
			return new ScreenPosition(x * factor, y * factor, approxDist);
		}
	}
}
