/*
 * Wraps one MessageModel as event data, set once in the constructor and exposed through the
 * read-only Message property.
 */
using System;
using AWEClientLibrary.WorldModel;

namespace GPSMission
{
	/// <summary>
	/// Summary description for NewMessageEventArgs.
	/// </summary>
	public class NewMessageEventArgs:EventArgs
	{
		private MessageModel		message;
		
		public MessageModel Message
		{
			get{return message;}
		}
		
		public NewMessageEventArgs(MessageModel message)
		{
			this.message = message;
		}
	}
}
