using ZalleRex;
using GeoFramework;

namespace Radar
{
	/// <summary>
	/// Describes the radar view: pixel size, zoom ranges, position and bearing of the target.
	/// </summary>
	public interface IRadarDescriptor
	{

     /**
     * Returns the number of pixels in x direction. This number reflects only
     * the radar paneling, <i>not</i> the background image on top of it.
     */
  		int getXPixels();

      	    /**
     * Returns the number of pixels in y direction. This number reflects only
     * the radari paneling, <i>not</i> the background image on top of it.
     */
  		int getYPixels();

      	    /**
     * Convenience method that allows the radar to map zoom levels to
     * concrete viewing ranges. The returned array will have at least one
     * electement.
     */
		double[] getStandardRanges();

      	    /**
     * Radar's connection to the zoom level. The returned value is guaranteed to
     * point into the index range of the array (that can be) returned by
     * getStandardRanges().
     *
     * @see getStandardRanges
     * @see setRefRangeIndex
     */
  		int getRefRangeIndex();

      	    /**
     * Radar's home range. This has been requested to be a redundant method with
     * getStandardRanges() and getRefRangeIndex. But this method might prove to
     * be too trustworthy because the radar might return a home range that is
     * not available as zoom-level...
     */
  		double getRefRange();

       /** Radar's reference position. */
  		TemporaryPosition getPosition();

      	    /**
     * Tell radar about the target's new position.
     */
  		void setPosition(TemporaryPosition p);

      	    /**
     * Radar's bearing in degrees. This is the target's heading.
     */
  		Azimuth getBearing();

      	    /** Redar's bearing in degrees. */
  		void setBearing(Azimuth b);

	}
}
