/*
 * Carries an InventoryModel as event data; the constructor stores it and the Inventory property
 * only reads it back.
 */
using System;
using AWEClientLibrary.WorldModel;

namespace GPSMission
{
	/// <summary>
	/// Summary description for NewInventoryEventArgs.
	/// </summary>
	public class NewInventoryEventArgs:EventArgs
	{
		private InventoryModel inv;
		
		public InventoryModel Inventory{get{return inv;}}
		
		public NewInventoryEventArgs(InventoryModel inv)
		{
			this.inv = inv;
		}
	}
}
