/*
 * Shows the player's mission name, user name, gold, minutes on track and distance covered, and
 * offers buttons to set a waymark, leave the current mission and quit. The constructor subscribes
 * to three GPSMission events, creates the labels and buttons, then calls the inherited Layout with
 * the resolution; the Layout_ overrides load the bitmaps and position everything for 240x320 or
 * 480x640. Labels are never added to Controls: they only hold text, font, location and size, and
 * OnPaint draws them itself on top of the background bitmaps, lines and icons. GPS updates are
 * stored in a field and handed to the UI thread with BeginInvoke before the labels change.
 * setGameMode switches the button bar between one wide quit button and a pair of quit-mission and
 * quit buttons.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SeldeTor;
using AlvaLin;
using GPSMission;

namespace GPSMissionWM5PPC
{
	public sealed class StatusScreen : BaseScreen
	{
		private delegate void UpdateLabelDelegate(Label label, String text);
        private System.ComponentModel.IContainer components;
		/// <summary>
		/// Chooses both the layout and the painting branch; any value other than the two handled
		/// resolutions leaves mission mode unchanged and makes OnPaint draw nothing.
		/// </summary>
		private Resolution resolution;
		private Label MissionNameLabel;
		private Label GoldAmountLabel;
		private Label TimeSpentText;
		private Label DistanceCoveredText;
		private Label UserNameLabel;
		private PBButton WayMarkButton;
		private PBButton CloseButton;
		private PBButton CancelQuestButton;

		/// <summary>
		/// These bitmaps stay null until a Layout_ override loads them, which is why each paint
		/// step checks them for null before drawing.
		/// </summary>
		private Bitmap Background = null;
		private Bitmap Seperator = null;
		private Bitmap GoldIcon = null;
		private Bitmap ClockIcon = null;
		private Bitmap WalkIcon = null;

		bool gameMode = false;
		private GPSMission.GPSMission GPSMissionObj;
		/// <summary>
		/// Written by the GPS event handler and read later on the UI thread by
		/// handleGPSPositionUpdate; if a newer event arrives before the queued handler runs, the
		/// handler shows the newer data.
		/// </summary>
		private GPSHelperEventArgs currentGPSData;
	
		/// <summary>
		/// Disposes only the container created in InitializeComponent, then lets the base class
		/// release the form.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose (disposing);
		}

		#region Designergenerierter Code

		/// <summary>
		/// Die für den Designer erforderliche Methode - verwenden Sie nicht
		/// den Code-Editor zum Ändern.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();

			// Zuweisungen der Instanzenvariablen
			this.AutoScaleMode	= System.Windows.Forms.AutoScaleMode.Dpi;
		}
		#endregion

		public StatusScreen( GPSMission.GPSMission gpsmission , Resolution	res )
		{		
			this.resolution	= res;
			this.BackColor		= GlobalDrawingObjects.BackgroundColor;
			this.ForeColor		= GlobalDrawingObjects.TextColor;
			GPSMissionObj			= gpsmission;
			// The handlers are attached before any label exists, so events raised during
			// construction would reach handlers whose labels are still null.
			GPSMissionObj.GPSPositionUpdate	+= new GPSPositionUpdateHandler(gpsMission_GPSPositionUpdate);
			GPSMissionObj.NewInventory		+= new NewInventoryHandler(gpsMission_NewInventory);
			GPSMissionObj.StartupProgress	+= new StartupProgressHandler(GPSMissionObj_StartupProgress);
			// Creates the components container that Dispose releases.
			InitializeComponent();

			this.SuspendLayout();

			// Missionname
			this.MissionNameLabel		= new Label();
			// The label's own Text is what OnPaint measures and draws; the placeholder stays until
			// a mission name or event replaces it.
			this.MissionNameLabel.Text	= "Not on a mission.";
			this.MissionNameLabel.BackColor	= GlobalDrawingObjects.BackgroundColor;
			this.MissionNameLabel.ForeColor	= GlobalDrawingObjects.TextColor;

			// Username
			this.UserNameLabel		= new Label();
			this.UserNameLabel.Text	= "Not logged in.";
			this.UserNameLabel.BackColor	= GlobalDrawingObjects.BackgroundColor;
			this.UserNameLabel.ForeColor	= GlobalDrawingObjects.TextColor;

			// Gold Amount
			this.GoldAmountLabel = new Label();
			this.GoldAmountLabel.Text = "---";
			this.GoldAmountLabel.BackColor	= GlobalDrawingObjects.BackgroundColor;
			this.GoldAmountLabel.ForeColor	= GlobalDrawingObjects.TextColor;			

			// Time Spent
			this.TimeSpentText			= new Label();
			this.TimeSpentText.Text		= "---";
			this.TimeSpentText.BackColor	= GlobalDrawingObjects.BackgroundColor;
			this.TimeSpentText.ForeColor	= GlobalDrawingObjects.TextColor;

			// Distance Covered
			this.DistanceCoveredText		= new Label();
			this.DistanceCoveredText.Text	= "---";
			this.DistanceCoveredText.BackColor	= GlobalDrawingObjects.BackgroundColor;
			this.DistanceCoveredText.ForeColor	= GlobalDrawingObjects.TextColor;

			// Waymark Button
			WayMarkButton = new PBButton();
			WayMarkButton.Click += new EventHandler(WayMarkButton_Click);
			// Only the buttons are added to Controls, so they alone receive input; their images
			// and sizes come later from the Layout_ overrides.
			this.Controls.Add( WayMarkButton );

			// Close Button
			CloseButton = new PBButton();
			CloseButton.Click += new EventHandler(CloseButton_Click);
			this.Controls.Add( CloseButton );

			// Cancel Button
			CancelQuestButton = new PBButton();
			CancelQuestButton.Click += new EventHandler(CancelQuestButton_Click);
			this.Controls.Add( CancelQuestButton );


			// Must run after every label and button is created, because the layout overrides set
			// their fonts, positions and images.
			Layout( res );
			this.ResumeLayout();
		}

		/// <summary>
		/// true shows the cancel-mission button and halves the quit button; false hides it and
		/// restores the wide quit button; Invalidate repaints with the new arrangement.
		/// </summary>
		public void setGameMode( bool inMission )
		{
			gameMode	= inMission;
			if( inMission == true )
				setMissionMode();
			else
				clearMissionMode();
			this.Invalidate();
		}

		private void setMissionMode()
		{
			if( resolution == Resolution.WIDTH_480_HEIGHT_640 )
				setMissionMode_480x640();
			else if( resolution == Resolution.WIDTH_240_HEIGHT_320 )
				setMissionMode_240x320();
		}

		private void clearMissionMode()
		{
			if( resolution == Resolution.WIDTH_480_HEIGHT_640 )
				clearMissionMode_480x640();
			else if( resolution == Resolution.WIDTH_240_HEIGHT_320 )
				clearMissionMode_240x320();
		}

		/// <summary>
		/// Reads the user name from the mission object rather than from the event arguments, on
		/// every progress event.
		/// </summary>
		private void GPSMissionObj_StartupProgress( StartupEventArgs args )
		{
			UserNameLabel.Text	= GPSMissionObj.UserName;
			this.Invalidate();
		}


		private void CancelQuestButton_Click(object sender, EventArgs e)
		{
			// Button2 makes "No" the default answer.
			DialogResult QuitResult = MessageBox.Show("Do you really want to leave the mission?", "Leave mission",	MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
			if ( QuitResult == DialogResult.Yes ) 
			{
				// A true result means a mission was running, so the main form is told to wait
				// until cancellation completes.
				bool missionIsRunning = GPSMissionObj.CancelCurrentQuest();
				if( missionIsRunning == true ) 
					((MainForm) Parent).WaitForQuestCancel();
			}
		}

		private void WayMarkButton_Click(object sender, EventArgs e)
		{
			((MainForm) Parent).OpenWayMarkPopup();
		}

		private void CloseButton_Click(object sender, EventArgs e)
		{
			// Stays empty outside quest mode, so the prompt then reads only the quit question.
			String closeMessage = "";
			// tell user that he'll still be in the mission when restarting
			if( GPSMissionObj.GameMode == GPSMission.GameMode.InQuestMode )
			{
				closeMessage = "You will still be in the same mission when restarting the next time! ";
			}
			// ask the player whether to quit anyway
			DialogResult QuitResult = MessageBox.Show( closeMessage+"Do you really want to quit?", "Quit GPSMission", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
			// Runs whether the user answered Yes or No.
			ResourceHelper.checkForUnusedBitmaps();
			if (QuitResult == DialogResult.Yes) {
				((Form)Parent).Close();
			}
		}

		void gpsMission_NewInventory(NewInventoryEventArgs invArgs)
		{
			SetGold( invArgs.Inventory.GoldCount );
			this.Invalidate();
		}

		
		void gpsMission_GPSPositionUpdate( GPSHelperEventArgs currentGPSData )
		{
			this.currentGPSData = currentGPSData;
			// Returns at once; the label update runs later on the UI thread that owns the screen.
			this.BeginInvoke( new EventHandler( handleGPSPositionUpdate ) );
		}

		private void handleGPSPositionUpdate( object sender , EventArgs args )
		{
			// With no history the time and distance labels keep their previous text, initially
			// "---".
			if( currentGPSData.History != null )
			{
				// The cast truncates: 1.9 minutes becomes 1 and reads "1 min", 2.4 becomes 2 and
				// gains the plural "2 mins"; 0 reads "0 min".
				int timespent 			= (int) currentGPSData.History.TimeOnTrack().TotalMinutes;
				TimeSpentText.Text		= timespent.ToString()+" min";
				if( timespent > 1 )
					TimeSpentText.Text += "s";

				// The "0.0" format keeps one decimal, so a distance of 1.26 km shows as "1.3 km".
				DistanceCoveredText.Text = currentGPSData.History.GetDistanceCovered().ToKilometers().Value.ToString( "0.0" ) + " km";
				this.Invalidate();
			}
		}

		private void UpdateLabel( Label label , String text )
		{
			label.Text = text;
			label.Refresh();
		}

		public void SetMissionName( String missionName )
		{
			MissionNameLabel.Text = missionName;
		}

		public void SetGold( Int32 gold )
		{
			GoldAmountLabel.Text = gold.ToString();
		}

		/// <summary>
		/// Close and cancel-mission buttons share the same spot; cancel starts hidden so the wide
		/// quit button fills the bar until setMissionMode_240x320 moves it.
		/// </summary>
		protected override void Layout_240x320() 
		{
			// Background bitmap
			Background				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.screen_back_240x320.png" );
			Seperator				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.seperator.png" );
			WalkIcon				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.walk_icon.png" );
			GoldIcon				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.gold_icon.png" );
			ClockIcon				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.clock_icon.png" );

			// Setting up the controls
			MissionNameLabel.Location		= new Point( 11 , 0 );		
			// The three value labels at y 55, 105 and 155 sit in the rows that Paint_240x320
			// separates with lines at 46, 93 and 143.
			MissionNameLabel.Font			= GlobalDrawingObjects.fontLargeBold;
			MissionNameLabel.Size			= new Size( 210 , 40 );

			UserNameLabel.Location			= new Point( 11 , 25 );		
			UserNameLabel.Font				= GlobalDrawingObjects.plainFont;
			UserNameLabel.Size				= new Size( 210 , 20 );

			GoldAmountLabel.Location		= new Point( 100 , 55 );
			GoldAmountLabel.Size			= new Size( 120 , 20 );
			GoldAmountLabel.Font			= GlobalDrawingObjects.fontVeryLarge;

			TimeSpentText.Location			= new Point( 100 , 105 );
			TimeSpentText.Size				= new Size( 120 , 20 );
			TimeSpentText.Font				= GlobalDrawingObjects.fontVeryLarge;

			DistanceCoveredText.Location	= new Point( 100 , 155 );
			DistanceCoveredText.Size		= new Size( 120 , 20 );
			DistanceCoveredText.Font		= GlobalDrawingObjects.fontVeryLarge;

			WayMarkButton.Location			= new Point( 3 , 198 );
			WayMarkButton.DefaultImage		= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_foto.png" );
			WayMarkButton.PressedImage		= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_foto_aktiv.png" );
			// Each button takes the size of its default image, so the clickable area matches the
			// drawn bitmap.
			WayMarkButton.Size				= new Size( WayMarkButton.DefaultImage.Width , WayMarkButton.DefaultImage.Height );

			CloseButton.Location			= new Point( 3 , 219 );
			CloseButton.DefaultImage		= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_quit_game_large.png" );
			CloseButton.PressedImage		= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_quit_game_large_aktiv.png" );
			CloseButton.Size				= new Size( CloseButton.DefaultImage.Width , CloseButton.DefaultImage.Height );

			CancelQuestButton.Location		= new Point( 3 , 219 );
			CancelQuestButton.DefaultImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_quit_mission.png" );
			CancelQuestButton.PressedImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_quit_mission_aktiv.png" );
			CancelQuestButton.Size			= new Size( CancelQuestButton.DefaultImage.Width , CancelQuestButton.DefaultImage.Height );
			CancelQuestButton.Visible		= false;
		}

		/// <summary>
		/// Shows the cancel-mission button at x 3 and puts the narrower quit image at x 120,
		/// splitting the bar in two.
		/// </summary>
		private void setMissionMode_240x320()
		{
			CancelQuestButton.Visible	= true;
			CloseButton.Location		= new Point( 120 , 219 );
			CloseButton.DefaultImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_quit_game.png" );
			CloseButton.PressedImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_quit_game_aktiv.png" );
			CloseButton.Size			= new Size( CloseButton.DefaultImage.Width , CloseButton.DefaultImage.Height );
		}

		/// <summary>
		/// Reverses setMissionMode_240x320: hides the cancel button and gives the quit button the
		/// wide image back at the left edge.
		/// </summary>
		private void clearMissionMode_240x320()
		{
			CancelQuestButton.Visible	= false;
			CloseButton.Location		= new Point( 3 , 219 );
			CloseButton.DefaultImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_quit_game_large.png" );
			CloseButton.PressedImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_240x320.b_quit_game_large_aktiv.png" );
			CloseButton.Size			= new Size( CloseButton.DefaultImage.Width , CloseButton.DefaultImage.Height );
		}

		/// <summary>
		/// Same arrangement as Layout_240x320 with coordinates and sizes roughly doubled, except
		/// the mission name uses fontLarge instead of fontLargeBold.
		/// </summary>
		protected override void Layout_480x640()
		{
			// Background bitmap
			Background				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.screen_back_480x640.png" );
			Seperator				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.seperator.png" );
			GoldIcon				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.gold_icon.png" );
			ClockIcon				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.clock_icon.png" );
			WalkIcon				= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.walk_icon.png" );

			// Setting up the controls
			MissionNameLabel.Location		= new Point( 22 , 0 );		
			MissionNameLabel.Font			= GlobalDrawingObjects.fontLarge;
			MissionNameLabel.Size			= new Size( 420 , 80 );

			UserNameLabel.Location			= new Point( 22 , 49 );		
			UserNameLabel.Font				= GlobalDrawingObjects.plainFont;
			UserNameLabel.Size				= new Size( 420 , 40 );

			GoldAmountLabel.Location		= new Point( 200 , 110 );
			GoldAmountLabel.Size			= new Size( 240 , 40 );
			GoldAmountLabel.Font			= GlobalDrawingObjects.fontVeryLarge;

			TimeSpentText.Location			= new Point( 200 , 210 );
			TimeSpentText.Size				= new Size( 240 , 40 );
			TimeSpentText.Font				= GlobalDrawingObjects.fontVeryLarge;

			DistanceCoveredText.Location	= new Point( 200 , 310 );
			DistanceCoveredText.Size		= new Size( 240 , 40 );
			DistanceCoveredText.Font		= GlobalDrawingObjects.fontVeryLarge;

			WayMarkButton.Location			= new Point( 7 , 397 );
			WayMarkButton.DefaultImage		= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_foto.png" );
			WayMarkButton.PressedImage		= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_foto_aktiv.png" );
			WayMarkButton.Size				= new Size( WayMarkButton.DefaultImage.Width , WayMarkButton.DefaultImage.Height );

			CloseButton.Location			= new Point( 7 , 439 );
			CloseButton.DefaultImage		= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_quit_game_large.png" );
			CloseButton.PressedImage		= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_quit_game_large_aktiv.png" );
			CloseButton.Size				= new Size( CloseButton.DefaultImage.Width , CloseButton.DefaultImage.Height );

			CancelQuestButton.Location		= new Point( 7 , 439 );
			CancelQuestButton.DefaultImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_quit_mission.png" );
			CancelQuestButton.PressedImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_quit_mission_aktiv.png" );
			CancelQuestButton.Size			= new Size( CancelQuestButton.DefaultImage.Width , CancelQuestButton.DefaultImage.Height );
			CancelQuestButton.Visible		= false;
		}

		/// <summary>
		/// The quit button moves to x 241, just past the middle of the 480-pixel bar, beside the
		/// now visible cancel button.
		/// </summary>
		private void setMissionMode_480x640()
		{
			CancelQuestButton.Visible	= true;
			CloseButton.Location		= new Point( 241 , 439 );
			CloseButton.DefaultImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_quit_game.png" );
			CloseButton.PressedImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_quit_game_aktiv.png" );
			CloseButton.Size			= new Size( CloseButton.DefaultImage.Width , CloseButton.DefaultImage.Height );
		}

		private void clearMissionMode_480x640()
		{
			CancelQuestButton.Visible	= false;
			CloseButton.Location		= new Point( 7 , 439 );
			CloseButton.DefaultImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_quit_game_large.png" );
			CloseButton.PressedImage	= ResourceHelper.LoadBitmapResource( "GPSMissionWM5PPC.Graphics_480x640.b_quit_game_large_aktiv.png" );
			CloseButton.Size			= new Size( CloseButton.DefaultImage.Width , CloseButton.DefaultImage.Height );
		}


		/// <summary>
		/// This screen has no media to reload, so the override is empty.
		/// </summary>
		public override void RefreshMedia()
		{
			// Do nothing
		}

		/// <summary>
		/// Draws the resolution-specific background first so the texts land on top; names are
		/// left-aligned and may be shortened, numbers are right-aligned within their label boxes.
		/// </summary>
		protected override void OnPaint( PaintEventArgs e )
		{
			if( resolution == Resolution.WIDTH_480_HEIGHT_640 )
				Paint_480x640( e );
			else if( resolution == Resolution.WIDTH_240_HEIGHT_320 )
				Paint_240x320( e );
			else
				return;

			DrawTextLabelLeft( MissionNameLabel , e.Graphics );
			DrawTextLabelLeft( UserNameLabel , e.Graphics );
			DrawTextLabelRight( GoldAmountLabel , e.Graphics );
			DrawTextLabelRight( TimeSpentText , e.Graphics );
			DrawTextLabelRight( DistanceCoveredText , e.Graphics );
		}

		protected void Paint_240x320( PaintEventArgs e )
		{
			if( Background != null )
			{
				e.Graphics.DrawImage( Background , 0 , 0 );
			}
			// The pen is created per paint call and disposed as soon as the three row lines are
			// drawn.
			Pen linePen = new Pen( Color.FromArgb( 69,69,69 ) , 1f );
			e.Graphics.DrawLine( linePen , 3 , 46  , 237, 46  );
			e.Graphics.DrawLine( linePen , 3 , 93  , 237, 93  );
			e.Graphics.DrawLine( linePen , 3 , 143 , 237, 143 );
			linePen.Dispose();

			if( Seperator != null )
			{
				// One separator sits just above the button bar at 198, the other under the mission
				// name.
				e.Graphics.DrawImage( Seperator , 0 , 194 );
				e.Graphics.DrawImage( Seperator , 0 , 22  );
			}

			if( GoldIcon != null )
			{
				e.Graphics.DrawImage( GoldIcon , 31 , 49 );
			}

			if( ClockIcon != null )
			{
				e.Graphics.DrawImage( ClockIcon , 31 , 96 );
			}

			if( WalkIcon != null )
			{
				e.Graphics.DrawImage( WalkIcon , 31 , 146 );
			}
		}

		protected void Paint_480x640( PaintEventArgs e )
		{
			if( Background != null )
			{
				e.Graphics.DrawImage( Background , 0 , 0 );
			}
			Pen linePen = new Pen( Color.FromArgb( 69,69,69 ) , 1f );
			// Row lines at 93, 187 and 288; each icon is drawn one pixel below its line.
			e.Graphics.DrawLine( linePen , 5 , 93  , 475, 93    );
			e.Graphics.DrawLine( linePen , 5 , 187 , 475, 187   );
			e.Graphics.DrawLine( linePen , 5 , 288 , 475, 288   );
			linePen.Dispose();

			if( Seperator != null )
			{
				e.Graphics.DrawImage( Seperator , 0 , 44  );
				e.Graphics.DrawImage( Seperator , 0 , 390 );
			}

			if( GoldIcon != null )
			{
				e.Graphics.DrawImage( GoldIcon , 36 , 94  );
			}

			if( ClockIcon != null )
			{
				e.Graphics.DrawImage( ClockIcon , 53 , 188 );
			}

			if( WalkIcon != null )
			{
				e.Graphics.DrawImage( WalkIcon , 65 , 289 );
			}
		}

		/// <summary>
		/// Offset is label width minus text width: a 120-wide label with 45-pixel text is drawn at
		/// X + 75; text wider than the label falls back to left drawing, which shortens it.
		/// </summary>
		protected void DrawTextLabelRight( Label label , Graphics g )
		{
			SizeF TextSize 		= g.MeasureString( label.Text , label.Font );
			Int32 OffsetFromRight 	= label.Size.Width - (Int32) TextSize.Width;
			if( OffsetFromRight < 0 )
			{
				DrawTextLabelLeft( label , g );
			}
			else
			{
				g.DrawString( label.Text , 
					label.Font , 
					GlobalDrawingObjects.textBrush , 
					label.Location.X + OffsetFromRight , 
					label.Location.Y );
			}
		}

		/// <summary>
		/// When the text is too wide, prefixes grow one character at a time until prefix plus "..."
		/// no longer fits; the previous prefix is used, so "Treasure" in a box that fits "Treas..."
		/// but not "Treasu..." becomes "Treas...". If even one character plus "..." is too wide,
		/// only "..." is drawn; if every shorter prefix fits, the full text is drawn unchanged.
		/// </summary>
		protected void DrawTextLabelLeft( Label label , Graphics g )
		{
			SizeF TextSize = g.MeasureString( label.Text , label.Font );
			Single TextWidth= TextSize.Width;
			String LabelText = label.Text;

			if( TextWidth > label.Size.Width )
			{
				bool finished = false;
				int len = 1;
				while( !finished && len < label.Text.Length )
				{
					TextSize = g.MeasureString( label.Text.Substring( 0 , len ) + "..." , label.Font );
					TextWidth= TextSize.Width;

					if( TextWidth > label.Size.Width )
					{
						LabelText = label.Text.Substring( 0 , len - 1 ) + "...";
						finished = true;
					}
					len ++;
				}
			}

			// Draws at the label's Location, since the label is not a child control and never
			// paints itself.
			g.DrawString( LabelText , 
				label.Font , 
				GlobalDrawingObjects.textBrush , 
				label.Location.X , 
				label.Location.Y 
				);
		}

		/// <summary>
		/// Left empty so the default background fill is skipped and all drawing comes from OnPaint.
		/// </summary>
		protected override void OnPaintBackground( PaintEventArgs e )
		{
		}
	}
}
