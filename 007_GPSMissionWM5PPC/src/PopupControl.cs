namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Base of every popup: a screen that the main form shows above the others and removes again
	/// when the popup raises PopupClosed.
	/// </summary>
	public abstract class PopupControl : BaseScreen
	{
		public event PopupClosedHandler PopupClosed;

		public PopupControl() : base()
		{
		}

		/// <summary>
		/// Tells the host that this popup is done.
		/// </summary>
		protected void OnClose()
		{
			if (PopupClosed != null)
			{
				PopupClosed();
			}
		}
	}
}
