using System;

namespace GPSMission
{
	/// <summary>
	/// Summary description for ItemPickupEventArgs.
	/// </summary>
	public class ItemPickupEventArgs:EventArgs
	{
		private int gold;
		
		public int Gold{get{return gold;}}
		
		public ItemPickupEventArgs(int gold)
		{
			this.gold = gold;
		}
	}
}
