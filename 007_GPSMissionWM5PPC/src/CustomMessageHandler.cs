/*
 * Routes a hardware key press to a callback. RegisterRecordKey binds the key to a window handle
 * through coredll, and CustomMessageHandler, a MessageWindow, receives the resulting WM_HOTKEY
 * messages and passes the hotkey id to the callback it was given. For the callback to fire, the
 * handle passed to RegisterRecordKey must be this message window's.
 */
using System;
using System.Windows.Forms;
using Microsoft.WindowsCE.Forms;
using System.Runtime.InteropServices;

namespace GPSMissionWM5PPC
{
	class CustomMessageHandler : MessageWindow
	{
		private const int WM_HOTKEY = 0x0312;

		// =======================================================================

		private HotkeyButtonCallBack ButtonCallback;

		// =======================================================================

		public CustomMessageHandler(HotkeyButtonCallBack buttonCallBack)
			: base()
		{
			this.ButtonCallback = buttonCallBack;
		}

		protected override void WndProc(ref Message msg)
		{
			switch (msg.Msg)
			{
				case WM_HOTKEY:
					// WParam carries the registered hotkey id. RegisterRecordKey uses the key code
					// itself as the id, so the callback receives VK_TRECORD.
					ButtonCallback((int)msg.WParam);
					break;
				default:
					// Let the base class handle an message.
					base.WndProc(ref msg);
					break;
			}
		}
	}

	// =======================================================================

	public class RegisterHKeys
	{
		private const int VK_TRECORD = 0xC4;

		[DllImport("coredll.dll", SetLastError = true)]
		public static extern bool RegisterHotKey(IntPtr hWnd, int id,
				 KeyModifiers Modifiers, int key);

		[DllImport("coredll.dll")]
		private static extern bool UnregisterFunc1(KeyModifiers modifiers, int keyID);

		public static void RegisterRecordKey(IntPtr hWnd)
		{
			// The key is unregistered with the Windows modifier first, so the RegisterHotKey call
			// that follows can claim it.
			UnregisterFunc1(KeyModifiers.Windows, VK_TRECORD);
			RegisterHotKey(hWnd, VK_TRECORD, KeyModifiers.Windows, VK_TRECORD);
		}
	}
}
