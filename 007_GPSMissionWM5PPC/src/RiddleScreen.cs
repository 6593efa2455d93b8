/*
 * Hosts the current riddle by swapping in a location-riddle or text-riddle child screen, chosen by
 * the type of the current riddle quest's first message. The constructor subscribes to the
 * GPSMission NewRiddle event and builds the child once right away. Each later event disposes the
 * old child and creates a new one on the UI thread. Media refresh and key events are forwarded to
 * whichever child is present.
 */
using System.Drawing;
using System.Windows.Forms;

using SeldeTor;

using GPSMission;
using AWEClientLibrary.WorldModel;

namespace GPSMissionWM5PPC
{
	public class RiddleScreen : BaseScreen
	{
		#region Variables
		private System.ComponentModel.IContainer components;

		private GPSMission.GPSMission GPSMissionObj;
		private BaseScreen SpezializedRiddleScreen;
		private Resolution resolution;
		#endregion
		private AWEClientLibrary.WorldModel.MessageModel CurrentRiddle;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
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
			this.SuspendLayout();
			// 
			// EventScreen
			// 
			this.Name = "EventScreen";
			this.ResumeLayout(false);

		}
		#endregion
		public RiddleScreen(GPSMission.GPSMission gpsmission, Resolution res)
		{
			//
			// Required for Windows Form Designer support
			//
			resolution = res;
			GPSMissionObj = gpsmission;
			InitializeComponent();

			GPSMissionObj.NewRiddle += new GPSMissionGeneralUpdateHandler(GPSMissionObj_NewRiddle);

			// Builds the first child immediately. The handle does not exist yet, so this call runs
			// inline rather than being queued.
			GPSMissionObj_NewRiddle();
		}

		// =======================================================================

		private void GPSMissionObj_NewRiddle()
		{
			// The event may be raised off the UI thread, so the rebuild is queued onto the
			// control's thread instead of run inline; before the control has a window (in the
			// constructor) it runs inline.
			if (this.IsHandleCreated)
				this.BeginInvoke(new InvokedNewRiddleDelegate(this.InvokedNewRiddle));
			else
				this.InvokedNewRiddle();
		}

		private delegate void InvokedNewRiddleDelegate();

		private void InvokedNewRiddle()
		{
			// When there is no current riddle, any existing child stays in place.
			Quest q = this.GPSMissionObj.CurrentRiddle;

			if (q != null)
			{
				// Only the first message decides the child type, so the quest must have at least
				// one message.
				MessageModel msg = (MessageModel)q.Messages[0];

				this.SuspendLayout();

				if (this.SpezializedRiddleScreen != null)
				{
					// The old child is removed from the controls and disposed before a new one
					// takes its place.
					this.Controls.Remove(SpezializedRiddleScreen);
					this.SpezializedRiddleScreen.Dispose();
				}

				switch (msg.Type)
				{
					case AWEClientLibrary.WorldModel.MessageModel.MessageType.RIDDLE_LOC:
						this.SpezializedRiddleScreen = new LocationRiddleScreen(this.GPSMissionObj, resolution, msg);
						break;
					case AWEClientLibrary.WorldModel.MessageModel.MessageType.RIDDLE_TEXT:
						// Only the text riddle screen also receives this screen's location.
						this.SpezializedRiddleScreen = new TextRiddleScreen(this.GPSMissionObj, resolution, msg, this.Location);
						break;
				}

				// Layout runs after the child is created because the Layout_ overrides set its
				// location and size. The child is then added to the controls.
				this.Layout(resolution);
				this.Controls.Add(SpezializedRiddleScreen);

				this.Update();
				this.ResumeLayout();
			}
		}
		// =======================================================================

		protected override void Layout_240x320()
		{
			// The child fills the top 240x240 area of the 240x320 screen.
			this.SpezializedRiddleScreen.Location = new Point(0, 0);
			this.SpezializedRiddleScreen.Size = new Size(240, 240);
		}

		// =======================================================================

		protected override void Layout_480x640()
		{
			this.SpezializedRiddleScreen.Location = new Point(0, 0);
			// At 480x640, the child covers the top 481 pixels.
			this.SpezializedRiddleScreen.Size = new Size(480, 481);
		}

		// =======================================================================
		// =======================================================================

		public override void RefreshMedia()
		{
			// Null until a riddle has produced a child, so forwarding is skipped until then.
			if (this.SpezializedRiddleScreen != null)
				this.SpezializedRiddleScreen.RefreshMedia();
		}

		// =======================================================================

		public override void ProcessKeyEvent(KeyEventArgs e)
		{
			if (this.SpezializedRiddleScreen != null)
				this.SpezializedRiddleScreen.ProcessKeyEvent(e);
		}
	
	}
}
