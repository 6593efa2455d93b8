/*
 * Displays a mission result summary. Gold comes from the message's Amount, and minutes and
 * kilometres come from the mission's track history, with dashes when there is none. The popup also
 * shows a fixed block of explanatory text and a close button. The constructor fills label objects
 * that only hold text and position, then calls Layout with its resolution. The Layout_ overrides
 * load the header, background and separator bitmaps and set every position. OnPaint picks the
 * matching Paint_ method for the images and fixed text, draws the label strings over them and
 * plays a success sound once. The button or the Return key calls OnClose.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SeldeTor;
using ZalleRex;

using GPSMission;

namespace GPSMissionWM5PPC
{
	public sealed class EOQPopup : PopupControl
	{
		/// <summary>
		/// Keeps repaints after the first complete paint from replaying the success sound.
		/// </summary>
		bool soundPlayed;

		/// <summary>
		/// The six labels are never added to Controls; only their Text and Location are read, as
		/// the strings and coordinates OnPaint draws.
		/// </summary>
		private System.Windows.Forms.Label GoldText;
		private System.Windows.Forms.Label TimeText;
		private System.Windows.Forms.Label DistanceText;

		private System.Windows.Forms.Label GoldAmount;
		private System.Windows.Forms.Label TimeAmount;
		private System.Windows.Forms.Label DistanceAmount;

		private PBButton CloseButton;

		AWEClientLibrary.WorldModel.MessageModel Message;

		System.Drawing.Bitmap Background;
		System.Drawing.Bitmap Header;
		System.Drawing.Bitmap Seperator;

		GPSMission.GPSMission GPSMissionObj;

		/// <summary>
		/// Chooses which Paint_ method OnPaint uses; any value other than the two handled ones
		/// leaves the popup unpainted.
		/// </summary>
		Resolution resolution;

		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		public EOQPopup(GPSMission.GPSMission gpsmission, Resolution res, 
			AWEClientLibrary.WorldModel.MessageModel message)
		{
			resolution = res;
			GPSMissionObj = gpsmission;
			Message = message;

			InitializeComponent();
			SuspendLayout();


			// create controls

			GoldText = new Label();
			GoldText.Text = "Awarded Gold: ";

			GoldAmount = new Label();
			// Gold is taken from the message, not from the track history.
			GoldAmount.Text = message.Amount.ToString();

			TimeText = new Label();
			TimeText.Text = "Your Time: ";

			TimeAmount = new Label();
			if(GPSMissionObj.TrackHistory != null)
			{
				// The cast truncates toward zero, so 2.9 minutes on track shows as 2.
				int Minutes = (int) GPSMissionObj.TrackHistory.TimeOnTrack().TotalMinutes;
				TimeAmount.Text = Minutes.ToString() + " min"; 

				// Only values above one get the plural: 0 and 1 read "0 min" and "1 min", while 5
				// reads "5 mins".
				if(Minutes > 1) TimeAmount.Text += "s";
			}
			else
			{
				// Without a track history there is no time to report, so a dash placeholder is
				// shown instead.
				TimeAmount.Text = "---";
			}
			 
			DistanceText = new Label();
			DistanceText.Text = "Your Distance: ";

			DistanceAmount = new Label();
			if(GPSMissionObj.TrackHistory != null)
			{
				// The "0.#" format keeps one digit before the point. 12.34 km shows as "12.3", 0.4
				// shows as "0.4", and 0 shows as "0".
				DistanceAmount.Text = GPSMissionObj.TrackHistory.GetDistanceCovered().ToKilometers().Value.ToString("0.#") + " km";
			}
			else
			{
				DistanceAmount.Text = "---";
			}


			CloseButton = new PBButton();
			CloseButton.Click +=new EventHandler(CloseButton_Click);
			// Only the button is a real child control, so it alone receives taps and draws its own
			// default and pressed images.
			this.Controls.Add(CloseButton);

			

			// set layout
			Layout(res);
			// Ends the suspension begun after InitializeComponent. The Layout_ overrides set the
			// location of every label and of the button, so they must not run before all of them
			// exist.
			ResumeLayout();
		}

		private void GPSMissionObj_NewInventory(NewInventoryEventArgs args)
		{
			GoldAmount.Text = args.Inventory.GoldCount.ToString();
			this.Invalidate();
		}

		protected override void Layout_240x320()
		{
			// Paint_240x320 skips any of these three bitmaps that is null.
			Background = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.background_blue.png");
			Header =     SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.eoq_header.png");
			Seperator =  SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.seperator.png");


			// Text columns sit at x 30 and 115 with rows 15 px apart; the 480x640 layout doubles
			// these to x 60 and 230 and rows 30 px apart.
			GoldText.Location = new Point(30, 105);
			GoldAmount.Location = new Point(115, 105);

			TimeText.Location = new Point(30, 120);
			TimeAmount.Location = new Point(115, 120);

			DistanceText.Location = new Point(30, 135);
			DistanceAmount.Location = new Point(115, 135);


			// The button spans nearly the full 240 px width: 3 + 233 leaves 4 px free on the
			// right.
			CloseButton.Location = new Point(3, 276);
			CloseButton.Size = new Size(233,20);
			CloseButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_blue_240x320.png");
			CloseButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_blue_pressed_240x320.png");

		}

		protected override void Layout_480x640()
		{
			Background = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.background_blue.png");
			Header =     SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.eoq_header.png");
			Seperator =  SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.seperator.png");


			GoldText.Location = new Point(60, 210);
			GoldAmount.Location = new Point(230, 210);

			TimeText.Location = new Point(60, 240);
			TimeAmount.Location = new Point(230, 240);

			DistanceText.Location = new Point(60, 270);
			DistanceAmount.Location = new Point(230, 270);


			// 7 + 466 leaves 7 px free on the right of the 480 px width, and the 40 px height is
			// twice the small layout's.
			CloseButton.Location = new Point(7, 553);
			CloseButton.Size = new Size(466,40);
			CloseButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_blue_480x640.png");
			CloseButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_blue_pressed_480x640.png");

		}

		/// <summary>
		/// A tap and the Return key in ProcessKeyEvent both end here; neither argument is used.
		/// </summary>
		private void CloseButton_Click(object sender, EventArgs e)
		{
			OnClose();
		}

		#region Drawing

		protected override void OnPaint(PaintEventArgs e)
		{

			// An unknown resolution returns here, so neither the label strings are drawn nor the
			// sound played.
			if(resolution == Resolution.WIDTH_480_HEIGHT_640)
			{
				Paint_480x640(e);
				
			}
			else if (resolution == Resolution.WIDTH_240_HEIGHT_320)
			{
				Paint_240x320(e);
			}
			else
			{
				return;
			}

			// Each label string is drawn at the location its Layout_ method set, in the shared
			// default font and popup text brush, over the images the Paint_ method drew first.
			e.Graphics.DrawString(
				GoldText.Text, 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				GoldText.Location.X, 
				GoldText.Location.Y);

			e.Graphics.DrawString(
				GoldAmount.Text, 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				GoldAmount.Location.X, 
				GoldAmount.Location.Y);

			e.Graphics.DrawString(
				TimeText.Text, 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				TimeText.Location.X, 
				TimeText.Location.Y);


			e.Graphics.DrawString(
				TimeAmount.Text, 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				TimeAmount.Location.X, 
				TimeAmount.Location.Y);

			e.Graphics.DrawString(
				DistanceText.Text, 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				DistanceText.Location.X, 
				DistanceText.Location.Y);


			e.Graphics.DrawString(
				DistanceAmount.Text, 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				DistanceAmount.Location.X, 
				DistanceAmount.Location.Y);

			// The sound is tied to the first paint that gets this far, not to construction, so it
			// plays when the popup first appears on screen.
			if(!soundPlayed)
			{
				SoundManager.GetInstance().PlaySound("mission_success.mp3");
				soundPlayed = true;
			}			

		}

		/// <summary>
		/// Draws the header at the top, the background from y 94, the separator at y 160 and five
		/// fixed text lines starting at y 176 every 15 px, below the label rows at 105 to 135.
		/// </summary>
		protected void Paint_240x320(PaintEventArgs e)
		{
			if (Header != null)
			{
				e.Graphics.DrawImage(Header, 0, 0);
			}

			if(Background != null)
			{
				e.Graphics.DrawImage(Background, 0, 94);
			}

			if(Seperator != null)
			{
				e.Graphics.DrawImage(Seperator, 0, 160);
			}

			e.Graphics.DrawString(
				"Go to www.mission-results.example for", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				28, 
				176);

			e.Graphics.DrawString(
				"detailed mission results! Compare", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				28, 
				191);	
			
			e.Graphics.DrawString(
				"your mission experience with other", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				28, 
				206);	
			
			e.Graphics.DrawString(
				"players, exchange comments and", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				28, 
				221);	
			
			e.Graphics.DrawString(
				"pictures and compare your ranking.", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				28, 
				236);		
		}

		/// <summary>
		/// Same arrangement as Paint_240x320 at double scale: background from y 187, separator at y
		/// 321, and text lines from y 353 every 30 px at x 56.
		/// </summary>
		protected void Paint_480x640(PaintEventArgs e)
		{
			if (Header != null)
			{
				e.Graphics.DrawImage(Header, 0, 0);
			}

			if(Background != null)
			{
				e.Graphics.DrawImage(Background, 0, 187);
			}

			if(Seperator != null)
			{
				e.Graphics.DrawImage(Seperator, 0, 321);
			}

			e.Graphics.DrawString(
				"Go to www.mission-results.example for", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				56, 
				353);

			e.Graphics.DrawString(
				"detailed mission results! Compare", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				56, 
				383);	
			
			e.Graphics.DrawString(
				"your mission experience with other", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				56, 
				413);	
			
			e.Graphics.DrawString(
				"players, exchange comments and", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				56, 
				443);	
			
			e.Graphics.DrawString(
				"pictures and compare your ranking.", 
				GlobalDrawingObjects.defaultFont,
				GlobalDrawingObjects.popupTextBrush, 
				56, 
				473);		
		}

		#endregion

		public override void RefreshMedia ()
		{
			
		}

		#region Component Designer generated code
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only managed disposal releases the component container; the base call runs in both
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

		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}
		#endregion

		public override void ProcessKeyEvent(KeyEventArgs e)
		{
			// Return acts like a tap on the close button; other keys are ignored.
			if (e.KeyCode == Keys.Return)	
				CloseButton_Click(null, null);
		}
	}
}
