/*
 * Declares parameterless callback delegates for a closed popup and a login.
 */
namespace GPSMissionWM5PPC
{
	#region EventHandlers
	public delegate void PopupClosedHandler();

	public delegate void OnLoginHandler();
	#endregion
}
