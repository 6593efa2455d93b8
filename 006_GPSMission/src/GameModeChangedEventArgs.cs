using System;

namespace GPSMission
{
	/// <summary>
	/// Summary description for GameModeChangedEventArgs.
	/// </summary>
	public class GameModeChangedEventArgs:EventArgs
	{
		private GameMode mode;
		
		public GameMode Mode{get{return mode;}}
		
		public GameModeChangedEventArgs(GameMode mode)
		{
			this.mode = mode;
		}
	}
}
