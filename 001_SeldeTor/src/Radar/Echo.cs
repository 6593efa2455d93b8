using AWEClientLibrary.Client;
using AWEClientLibrary.WorldModel;
using GeoFramework;

namespace Radar
{
	/// <summary>
	/// A locatable shown on the radar: its screen position, taken from the radar's position when
	/// the echo is made, and that position shifted by the radar's moves since.
	/// </summary>
	public class Echo
	{
		private ILocatable target;
		private IRadarDescriptor radar;
		private ScreenPosition screenPosition;
		private ScreenPosition translatedScreenPosition;

		public Echo(ILocatable target, IRadarDescriptor radar, IAWEServiceProvider serviceProvider)
		{
			this.target = target;
			this.radar = radar;
			screenPosition = new ScreenPosition(radar, target.GetPosition());
			translatedScreenPosition = screenPosition;
		}

		public ILocatable GetTarget()
		{
			return target;
		}

		/// <summary>
		/// Sets the shown position to the original one plus translation, the whole shift since
		/// the echo was made; calling it again with the same translation changes nothing.
		/// </summary>
		public void Translate(ScreenPosition translation)
		{
			translatedScreenPosition = screenPosition.Add(translation);
		}

		public ScreenPosition GetTranslatedScreenPosition()
		{
			return translatedScreenPosition;
		}

		/// <summary>
		/// The bearing from the radar's current position to the target.
		/// </summary>
		public Azimuth GetTrueBearing()
		{
			return radar.getPosition().BearingTo(target.GetPosition());
		}
	}
}
