/*
 * Orders WorldObjects by ascending distance in meters from one fixed position, so an
 * IComparer-based sort puts nearer objects first.
 */
using AWEClientLibrary.WorldModel;
using System.Collections;

using ZalleRex;

namespace GPSMission
{
	public class WODistanceComparer:IComparer
	{
		private TemporaryPosition pos;
		/// <summary>
		/// Maps object ids to distances so each id's distance is computed once per comparer;
		/// entries never refresh, so a new position needs a new comparer.
		/// </summary>
		private Hashtable cache = new Hashtable();
		
		private double getDistance(WorldObject obj)
		{
			if( cache[obj.GetId()] != null )
			{
				return (double)cache[obj.GetId()];
			}
			
			double dist = pos.DistanceTo(obj.GetPosition()).ToMeters().Value;
			
			cache.Add(obj.GetId(), dist);
			
			return dist;
		}
		
		public WODistanceComparer(TemporaryPosition position)
		{
			pos = position;
		}
		
		public int Compare(object objx, object objy)
		{
			if( (objx is WorldObject) && (objy is WorldObject ) )
			{
				WorldObject x = (WorldObject)objx;
				WorldObject y = (WorldObject)objy;
				double d1 = this.getDistance(x);
				double d2 = this.getDistance(y);
				
				// Equal distances, and an object with itself, return 0.
				if( d1 < d2 )
				{
					return -1;
				}
				else
				{
					return d1 > d2 ? 1 : 0;
				}
			}
			// Any pair where either argument is not a WorldObject counts as equal.
			return 0;
		}
	}
}
