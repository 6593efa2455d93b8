namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Receives the ID of the button that was pressed.
	/// </summary>
	public delegate void HotkeyButtonCallBack(int ButtonID);

	#region Modifier key and hardware keys
	/// <summary>
	/// Contains the various available keycode modifiers. When combining them, e.g. Alt+Ctrl, the
	/// int equivalents of the enum items can safely be added, i.e. (int) Alt + (int) Control. 
	/// The default modifier is none.
	/// </summary>
	public enum KeyModifiers 
	{
		None = 0x0,
		Alt = 0x01, 
		Control = 0x02, 
		Shift = 0x04, 
		Windows = 0x08, 
		Modkeyup = 0x1000
	};

	/// <summary>
	/// Contains the keycodes of all hardware keys on an HP iPAQ. The Hardware keys for other manufacturers
	/// are probably completely different.
	/// </summary>
	public enum KeysHardware
	{
		Hardware1 = 0xc1, Hardware2 = 0xc2, Hardware3 = 0xc3, Hardware4 = 0xc4, Hardware5 = 0xc5
	}
	#endregion
}
