/*
 * Event data for a WorldObject handed to the constructor; the WorldObject property returns that
 * same reference and has no setter.
 */
using System;
using AWEClientLibrary.WorldModel;

namespace GPSMission
{
	/// <summary>
	/// Summary description for NewPhotoTaskEventArgs.
	/// </summary>
	public class NewPhotoTaskEventArgs:EventArgs
	{
		private WorldObject worldObject;
		
		public WorldObject WorldObject{get{return worldObject;}}
		
		public NewPhotoTaskEventArgs(WorldObject worldObject)
		{
			this.worldObject = worldObject;
		}
	}
}
