/*
 * Draws a status strip with a network light, a GPS light and the current time over a background
 * image chosen for the screen resolution. Each light is a StopLightControl driven by a GPSMission
 * status event: the handler maps the status type to red, yellow or green and posts the change to
 * the UI thread with BeginInvoke. The time is held in a Label that is not added to Controls.
 * OnPaint composes the background and the time text into an off-screen bitmap and copies it to the
 * screen in one step, with OnPaintBackground left empty. A timer re-arms itself to fire at each
 * turn of the minute.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SeldeTor;

namespace GPSMissionWM5PPC
{
/// <summary>
/// Summary description for StatusBarControl.
/// </summary>
public sealed class StatusBarControl : BaseScreen
{
	/// <summary>
	/// Source of the GPS and server status events; the constructor subscribes to both and reads
	/// their current values.
	/// </summary>
	private GPSMission.GPSMission GPSMissionObj;

	private StopLightControl NetworkStatusCntrl;
	private StopLightControl GPSStatusCntrl;

	private System.Windows.Forms.Label TimeLabel;
	private System.Windows.Forms.Timer TimeUpdateTimer;

	/// <summary>
	/// Loaded by the layout method for the active resolution; OnPaint draws it first on every
	/// frame.
	/// </summary>
	private Bitmap BackgroundImage;
	/// <summary>
	/// Off-screen surface that OnPaint draws into; OnResize replaces it so it matches the control's
	/// current Width and Height.
	/// </summary>
	private Bitmap BackBuffer;

	/// <summary>
	/// Required designer variable.
	/// </summary>
	private System.ComponentModel.IContainer components;

	//////////////////////////////////////////////////////////////////////
	/// --- Constructor ---
	//////////////////////////////////////////////////////////////////////

	public StatusBarControl(GPSMission.GPSMission gpsmission, SeldeTor.Resolution resolution)
	{
		this.GPSMissionObj = gpsmission;
		// Built from the size the control has at this point; a later resize swaps it for a bitmap
		// of the new size.
		BackBuffer = new Bitmap(Width,Height);

		InitializeComponent();
		// The layout is suspended here and resumed once the controls are built and laid out.
		this.SuspendLayout();

		// The handlers below post through BeginInvoke, which needs a window handle.
		this.CreateHandle();
		// Both lights start red and are then set from the current status by one direct call to
		// their handler.
		GPSStatusCntrl = new StopLightControl();
		GPSStatusCntrl.State = StopLightControl.StopLightControlState.Red;
		this.Controls.Add(GPSStatusCntrl);

		GPSMissionObj.GPSStatusUpdate += new GPSMission.StatusUpdateEventHandler(GPSMissionObj_OnGPSStatusUpdate);
		// Calling the handler once with the current GPSStatus brings the light up to date without
		// waiting for the next event; the window handle created above lets its BeginInvoke be
		// queued.
		GPSMissionObj_OnGPSStatusUpdate(new GPSMission.StatusUpdateEventArgs(GPSMissionObj.GPSStatus));

		NetworkStatusCntrl = new StopLightControl();
		NetworkStatusCntrl.State = StopLightControl.StopLightControlState.Red;
		this.Controls.Add(NetworkStatusCntrl);

		GPSMissionObj.ServerStatusUpdate += new GPSMission.StatusUpdateEventHandler(GPSMissionObj_OnServerStatusUpdate);
		// Same start-up step for the server light, using the current ServerStatus.
		GPSMissionObj_OnServerStatusUpdate(new GPSMission.StatusUpdateEventArgs(GPSMissionObj.ServerStatus));

		// The label only carries text, font and position for OnPaint to draw; it is not added to
		// Controls.
		TimeLabel = new Label();
		TimeLabel.Text = DateTime.Now.ToShortTimeString();
		TimeLabel.Font = GlobalDrawingObjects.defaultFontBold;

		// Layout has to run after the lights and the label exist, because the layout methods set
		// their positions, sizes and images.
		Layout(resolution);
		this.ResumeLayout(); // rebuild layout
		TimeUpdateTimer = new Timer();
		// The first tick is timed for the next minute boundary: at 12:30:45 the interval is
		// (60-45)*1000 = 15000 ms, and at second 0 it is a full 60000 ms.
		TimeUpdateTimer.Interval = (60-DateTime.Now.Second)*1000;
		TimeUpdateTimer.Tick      +=new EventHandler(TimeUpdateTimer_Tick);
		TimeUpdateTimer.Enabled   = true;
	}
	//////////////////////////////////////////////////////////////////////
	/// --- Layout ---
	//////////////////////////////////////////////////////////////////////

	protected override void Layout_240x320()
	{
		// Pixel positions for the 240x320 art; the 480x640 layout uses roughly double these
		// values.
		BackgroundImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.status_back_240x320.png");
		
		GPSStatusCntrl.Location = new Point(26, 3);
		GPSStatusCntrl.Size = new Size(24, 16);
		GPSStatusCntrl.Red = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.gpsicon_red_240x320.png");
		GPSStatusCntrl.Yellow =  ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.gpsicon_yellow_240x320.png");
		GPSStatusCntrl.Green =  ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.gpsicon_green_240x320.png");
	
		NetworkStatusCntrl.Location = new Point(3, 3);
		NetworkStatusCntrl.Size = new Size(20, 16);
		NetworkStatusCntrl.Red = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.networkicon_red_240x320.png");
		NetworkStatusCntrl.Yellow =   ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.networkicon_yellow_240x320.png");
		NetworkStatusCntrl.Green = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.networkicon_green_240x320.png");
		
		TimeLabel.Location = new Point(180, 1);
		TimeLabel.Size = new Size(35, 15);
	}
    
	protected override void Layout_480x640()
	{
		BackgroundImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.status_back_480x640.png");
		
		GPSStatusCntrl.Location = new Point(52, 6);
		GPSStatusCntrl.Size = new Size(48, 33);
		GPSStatusCntrl.Red = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.gpsicon_red_480x640.png");
		GPSStatusCntrl.Yellow = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.gpsicon_yellow_480x640.png");
		GPSStatusCntrl.Green = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.gpsicon_green_480x640.png");
	
		NetworkStatusCntrl.Location = new Point(6, 6);
		NetworkStatusCntrl.Size = new Size(39, 33);
		NetworkStatusCntrl.Red = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.networkicon_red_480x640.png");
		NetworkStatusCntrl.Yellow =    ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.networkicon_yellow_480x640.png");
		NetworkStatusCntrl.Green =  ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.networkicon_green_480x640.png");
		
		TimeLabel.Location = new Point(360, 2);
		TimeLabel.Size = new Size(70, 30);
	}

	//////////////////////////////////////////////////////////////////////
	/// --- Event Handling ---
	//////////////////////////////////////////////////////////////////////

	private void TimeUpdateTimer_Tick(Object sender, EventArgs e)
	{
		// The time text is read on the tick; the label change and the repaint run on the UI thread
		// through UpdateLabel.
		string newTime = DateTime.Now.ToShortTimeString();

		UpdateLabelDelegate ul = new UpdateLabelDelegate(UpdateLabel);
		this.BeginInvoke(ul, new Object[] { TimeLabel, newTime });

		// update timer interval so that it always updates at turn of minute
		TimeUpdateTimer.Interval = (60-DateTime.Now.Second)*1000;

	}
	
	private delegate void UpdateLabelDelegate(Label label, string text);
	/// <summary>
	/// Setting the text alone would not show, because the label is only drawn by OnPaint; Refresh
	/// repaints the whole bar at once.
	/// </summary>
	private void UpdateLabel(Label label, string text)
	{
		label.Text = text;
		this.Refresh();
	}

	/// <summary>
	/// Signature for UpdateSLC, so light changes can be marshalled to the UI thread with
	/// BeginInvoke.
	/// </summary>
	private delegate void UpdateSLCDelegate(StopLightControl slc, StopLightControl.StopLightControlState state);
	
	/// <summary>
	/// Maps server status to the network light: Searching is yellow, OK is green, and NotConnected
	/// or Error is red. Any other status type leaves the light unchanged. Each update is posted
	/// with BeginInvoke, so the event can be raised from any thread.
	/// </summary>
	private void GPSMissionObj_OnServerStatusUpdate(GPSMission.StatusUpdateEventArgs args)
	{		
		switch (args.Status.Type)
		{	
			case GPSMission.StatusType.Searching:
						this.BeginInvoke(new UpdateSLCDelegate(UpdateSLC), new Object[] { NetworkStatusCntrl,
								 					 		 StopLightControl.StopLightControlState.Yellow});
						break;
			case GPSMission.StatusType.OK:
						this.BeginInvoke(new UpdateSLCDelegate(UpdateSLC), new Object[] { NetworkStatusCntrl,
								 					 		  StopLightControl.StopLightControlState.Green});
						break;
			case GPSMission.StatusType.NotConnected:
			case GPSMission.StatusType.Error:
						this.BeginInvoke(new UpdateSLCDelegate(UpdateSLC), new Object[] { NetworkStatusCntrl,
									 					 	  StopLightControl.StopLightControlState.Red});
						break;
		}
	}

	/////////////////////////////////////////////////////////////////////////////

	private void GPSMissionObj_OnGPSStatusUpdate(GPSMission.StatusUpdateEventArgs args)
	{		
		// Same mapping as the server handler, applied to the GPS light: OK gives green, Searching
		// yellow, NotConnected and Error red; any other status type leaves the light unchanged.
		switch (args.Status.Type)
		{	
			case GPSMission.StatusType.OK:
						this.BeginInvoke(new UpdateSLCDelegate(UpdateSLC), new Object[] { GPSStatusCntrl,
								 					 		  StopLightControl.StopLightControlState.Green});
						break;
			case GPSMission.StatusType.Searching:
						this.BeginInvoke(new UpdateSLCDelegate(UpdateSLC), new Object[] { GPSStatusCntrl,
								 					 		 StopLightControl.StopLightControlState.Yellow});
						break;
			case GPSMission.StatusType.NotConnected:
			case GPSMission.StatusType.Error:
						this.BeginInvoke(new UpdateSLCDelegate(UpdateSLC), new Object[] { GPSStatusCntrl,
									 					 	  StopLightControl.StopLightControlState.Red});
						break;
		}
	}

	/// <summary>
	/// Runs on the UI thread through BeginInvoke; after construction, this is the only place the
	/// lights' State is set.
	/// </summary>
	private void UpdateSLC(StopLightControl slc,
							StopLightControl.StopLightControlState state)
	{
		slc.State = state;
	}
	
	//////////////////////////////////////////////////////////////////////
	/// --- Implementation ---
	//////////////////////////////////////////////////////////////////////	

	protected override void OnPaint(PaintEventArgs e)
	{
		// Drawing into BackBuffer first means the screen receives one finished image rather than a
		// background and then text drawn over it.
		Graphics gr = Graphics.FromImage(BackBuffer);
		gr.DrawImage(BackgroundImage, 0 ,0);
		// The time is drawn at the label's layout position with the label's font, since the label
		// itself is never shown.
		gr.DrawString(TimeLabel.Text,TimeLabel.Font,
						GlobalDrawingObjects.blackBrush,
						TimeLabel.Location.X,TimeLabel.Location.Y);
		gr.Dispose();
		
		// Copies the composed frame in a single call; because OnPaintBackground is empty, nothing
		// is erased before it.
		e.Graphics.DrawImage(BackBuffer, 0,0);	
	}

	protected override void OnPaintBackground(PaintEventArgs e)
	{
		//prevents erasing background to avoid flicker
	}

	protected override void OnResize(EventArgs e)
	{
		// The old bitmap is disposed before it is replaced, which releases its memory at once
		// instead of waiting for collection.
		if (BackBuffer != null)
		{
			BackBuffer.Dispose();
			BackBuffer = null;
		}
		// The new buffer takes the new Width and Height, so the next OnPaint composes a frame of
		// the right size.
		BackBuffer = new Bitmap(Width,Height);
		base.OnResize(e);
	}
		/////////////////////////////////////////////////////////////////////////////

	public override void RefreshMedia()
	{
		// this function is just a stub
	}

	/// <summary> 
	/// Clean up any resources being used.
	/// </summary>
	protected override void Dispose( bool disposing )
	{
		// Designer components are released only on an explicit dispose; base.Dispose runs in both
		// cases.
		if( disposing )
		{
			if(components != null)
			{
				components.Dispose();
			}
		}
		base.Dispose( disposing );
	}

	#region Component Designer generated code
	/// <summary> 
	/// Required method for Designer support - do not modify 
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
		System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(StatusBarControl));
		this.SuspendLayout();
		// 
		// StatusBarControl
		// 
		this.Name = "StatusBarControl";
		this.ResumeLayout(false);
	}
	#endregion
}

}
