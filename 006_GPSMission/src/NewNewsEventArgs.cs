/*
 * Event data holding one NewsModel, fixed by the constructor and returned unchanged by the
 * read-only News property.
 */
using System;
using AWEClientLibrary.WorldModel;

namespace GPSMission
{
	/// <summary>
	/// Summary description for NewNewsEventArgs.
	/// </summary>
	public class NewNewsEventArgs:EventArgs
	{
		private NewsModel	news;
		
		public NewsModel News
		{
			get{return news;}
		}
		
		public NewNewsEventArgs(NewsModel news)
		{
			this.news = news;
		}
	}
}
