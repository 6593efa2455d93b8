/*
 * Wraps the Windows CE soft input panel calls in coredll.dll: showing or hiding the panel, asking
 * whether one is available, and reading its flags and screen rectangles. GetSipInfo sets cbSize to
 * the marshalled size of SIP_INFO before calling SipGetInfo, and returns the filled struct without
 * checking the call's boolean result.
 */
using System;
using System.Runtime.InteropServices;


namespace GPSMissionWM5PPC
{
	/// <summary>
	/// SIP...
	/// </summary>
	public static class SIP
	{
#region DllImports
		[DllImport("coredll.dll")]
		public static extern void SipShowIM(int dwFlag);
		
		[DllImport("coredll.dll")]
		public static extern bool SipGetInfo(ref SIP_INFO sipinfo);
		
		[DllImport("coredll.dll")]
		public static extern int SipStatus();
#endregion

		public const int SIPF_OFF = 0x00;
		public const int SIPF_ON = 0x01;
		public const int SIPF_DOCKED = 0x02;
		public const int SIPF_LOCKED = 0x04;

		public const int SIP_STATUS_UNAVAILABLE = 0;
		public const int SIP_STATUS_AVAILABLE = 1;

		public struct SIP_INFO
		{
			public int cbSize;
			public int fdwFlags;
			public RECT rcVisibleDesktop;
			public RECT rcSipRect;
			public int dwImDataSize;
			public IntPtr pvImData;
		}

		public struct RECT
		{
			public int Left;
			public int Top;
			public int Right;
			public int Bottom;
		}

		public static SIP.SIP_INFO GetSipInfo()
		{
			SIP_INFO SipInfo = new SIP_INFO();
			SipInfo.cbSize = Marshal.SizeOf(typeof(SIP_INFO));
			SipGetInfo(ref SipInfo);
			return SipInfo;
		}

	}
}
