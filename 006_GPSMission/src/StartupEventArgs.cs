/*
 * Event data pairing a login string with a flag saying whether the login is missing; both are set
 * only by the constructor.
 */
using System;

namespace GPSMission
{
	/// <summary>
	/// Summary description for StartupEventArgs.
	/// </summary>
	public class StartupEventArgs:EventArgs
	{
		private bool loginMissing;
		private string login;
		
		public bool LoginMissing{get{return loginMissing;}}
		public string Login{get{return login;}}
		
		public StartupEventArgs(string login, bool loginMissing)
		{
			this.login = login;
			this.loginMissing = loginMissing;
		}
	}
}
