/*
 * Event data wrapping one Status value, a small struct that pairs a StatusType with a message
 * string.
 */
using System;

namespace GPSMission
{
	/// <summary>
	/// Summary description for StatusUpdateEventArgs.
	/// </summary>
	public class StatusUpdateEventArgs:EventArgs
	{
		private Status status;
		public Status Status{get{return status;}}
		
		public StatusUpdateEventArgs(Status status)
		{
			this.status = status;
		}
	}
    /// <summary>
    /// Being a struct, Status is copied on assignment, and its fields stay writable on each copy.
    /// </summary>
    public struct Status
    {
        public StatusType Type;
        public string Message;

        public Status(StatusType type, string message)
        {
            Type = type;
            Message = message;
        }
    }
}
