/*
 * Shows one riddle message as a screen: its title and question, its picture, a box for the answer,
 * and buttons to send it, open the soft keyboard and ask for help. The screen follows the soft
 * input panel through sipStatus. When the panel is on, MoveControl lifts the answer box and help
 * button above it; when it is off, DrawTextBoxDown returns them to their resting place for the
 * resolution. checkSIP runs on every paint and every RefreshMedia, compares the panel flags with
 * sipStatus and redoes that placement on any change. Sending passes the answer to GPSMission, asks
 * the main form to wait for the result and disables the send button.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ZalleRex;
using SeldeTor;
using AWEClientLibrary.WorldModel;

namespace GPSMissionWM5PPC
{
	public sealed class TextRiddleScreen : BaseScreen
	{
		private System.Windows.Forms.Label TitleLabel;
		private CustomTextbox QuestionTextBox;
		private System.Windows.Forms.TextBox AnswerTextBox;
		private System.Windows.Forms.PictureBox Picture;
		private PBButton SendAnswerButton;
		private PBButton KeyboardButton;
		private PBButton HelpButton;

		private Bitmap Background;
		private Bitmap Seperator;
		private Bitmap Header;
		
		/// <summary>
		/// The message being answered; supplies the title, question text and picture id, and is
		/// passed back to AnswerQuest.
		/// </summary>
		private MessageModel RiddleMessage;
		private GPSMission.GPSMission GPSMissionObj;
		
		/// <summary>
		/// Last panel flag word seen; it starts at 0, so the layout run during construction treats
		/// the keyboard as hidden.
		/// </summary>
		private int sipStatus;
		private SeldeTor.Resolution resolution;

		/// <summary>
		/// On-screen offset of this screen's container, which MoveControl needs to compare local
		/// positions with the panel rectangle.
		/// </summary>
		private Point containerPosition;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		public TextRiddleScreen(GPSMission.GPSMission gpsmission,
								Resolution res,
								MessageModel message,
								Point containerPosition)
		{
			this.GPSMissionObj = gpsmission;
			this.RiddleMessage = message;
			this.resolution = res;
			this.containerPosition = containerPosition;
			
			InitializeComponent();
			this.SuspendLayout(); // while initialalising pause all layouts
			
			// Title
			TitleLabel = new Label();
			// The title label is not added to Controls; OnPaint draws its text at its layout
			// position.
			TitleLabel.Text = RiddleMessage.MessageTitle;
			TitleLabel.BackColor = GlobalDrawingObjects.BackgroundColor;
			TitleLabel.ForeColor = GlobalDrawingObjects.TextColor;
			TitleLabel.Font = GlobalDrawingObjects.defaultFont;
			
			// Question
			QuestionTextBox = new CustomTextbox(resolution);
			QuestionTextBox.Text = RiddleMessage.MessageText;
			QuestionTextBox.BackColor = GlobalDrawingObjects.BackgroundColor;
			QuestionTextBox.ForeColor = GlobalDrawingObjects.TextColor;
			QuestionTextBox.Font = GlobalDrawingObjects.defaultFont;
			this.Controls.Add(QuestionTextBox);

			// Picture
			Picture = new System.Windows.Forms.PictureBox();
			Picture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
			// The image returned here may still be a download placeholder; RefreshMedia swaps in
			// the real image later.
			Picture.Image = ImageManager.GetInstance().GetImage(message.ImageId);
			this.Controls.Add(Picture);
		
			// Send Answer Button
			SendAnswerButton = new PBButton();
			SendAnswerButton.Click += new EventHandler(SendAnswerButton_Click);
			this.Controls.Add(SendAnswerButton);

			// Open Keyboard Button
			KeyboardButton = new PBButton();
			KeyboardButton.Click += new EventHandler(KeyboardButton_Click);
			this.Controls.Add(KeyboardButton);

			// Show Help
			HelpButton = new PBButton();
			HelpButton.Click +=new EventHandler(HelpButton_Click);
			this.Controls.Add(HelpButton);

			// Answer
			AnswerTextBox = new TextBox();
			AnswerTextBox.Text = "";
			AnswerTextBox.Font = GlobalDrawingObjects.defaultFont;
			this.Controls.Add(AnswerTextBox);

			// Layout runs last, because the layout methods place and skin every control created
			// above.
			Layout(res);
			this.ResumeLayout(); // rebuild layout
		}

		private void HelpButton_Click(Object sender, EventArgs e)
		{
		}
	
		protected override void Layout_240x320()
		{
			Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.screen_back_240x320.png");
			Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.status_header.png");		
			Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.seperator.png");
			
			// Title
			TitleLabel.Location = new Point(25,3);
			TitleLabel.Size = new Size(209,14);
			
			// Question
			QuestionTextBox.Location = new Point(7,137);
			QuestionTextBox.Size = new System.Drawing.Size(229,57);
			
			// Answer
			AnswerTextBox.Size = new System.Drawing.Size(209, 20);
			
			// Help
			HelpButton.Size = new System.Drawing.Size(20,20);
			
			// Only the ON bit is tested; during construction sipStatus is still 0, so that call
			// takes the else branch.
			if((sipStatus & SIP.SIPF_ON) != 0)
			{
				MoveControl(AnswerTextBox);
				MoveControl(HelpButton);
			}	else
			{
				DrawTextBoxDown_240x320();
			}
			
			// The picture spans y 25 to 132, just above the separator drawn at 133 and the
			// question box at 137.
			Picture.Location = new System.Drawing.Point(49, 25);
			Picture.Size = new System.Drawing.Size(142,107);
				
			// Send Answer
			SendAnswerButton.Location = new Point(120,220);
			SendAnswerButton.Size = new System.Drawing.Size(116,20);
			SendAnswerButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.send_button_240x320.png");
			SendAnswerButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.send_button_pressed_240x320.png");

			// Open Keyboard
			KeyboardButton.Location = new Point(4,220);
			KeyboardButton.Size = new System.Drawing.Size(116,20);
			KeyboardButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.keyboard_button_small_240x320.png");
			KeyboardButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.keyboard_button_small_pressed_240x320.png");

			HelpButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.question_button_240x320.png");
			HelpButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.question_button_pressed_240x320.png");
		}

		protected override void Layout_480x640()
		{
			Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.screen_back_480x640.png");
			Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.status_header.png");
			Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.seperator.png");
			
			// Title
			TitleLabel.Location = new Point(50,5);
			TitleLabel.Size = new Size(418,28);
			
			// Coordinates are about double those of the 240x320 layout, e.g. the question box at
			// 7,137 becomes 15,274.
			QuestionTextBox.Location = new Point(15,274);
			QuestionTextBox.Size = new Size(458,115);
			
			AnswerTextBox.Size = new Size(418, 39);
			
			HelpButton.Size = new Size(40,40);
									
			if((sipStatus & SIP.SIPF_ON)!=0)
			{
				MoveControl(AnswerTextBox);
				MoveControl(HelpButton);
			}
			else
			{
				DrawTextBoxDown_480x640();
			}
			
			Picture.Location = new System.Drawing.Point(98, 51);
			Picture.Size = new System.Drawing.Size(284,213);
			
			SendAnswerButton.Location = new Point(241,439);
			SendAnswerButton.Size = new System.Drawing.Size(232,40);
			SendAnswerButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.send_button_480x640.png");
			SendAnswerButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.send_button_pressed_480x640.png");
			
			KeyboardButton.Location = new Point(7,439);
			KeyboardButton.Size = new System.Drawing.Size(232,40);
			KeyboardButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.keyboard_button_small_480x640.png");
			KeyboardButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.keyboard_button_small_pressed_480x640.png");

			HelpButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.question_button_480x640.png");
			HelpButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.question_button_pressed_480x640.png");
		}

		protected void DrawTextBoxDown (Resolution res)
		{
			// Any other resolution leaves the answer box and help button where they are.
			if(res == Resolution.WIDTH_240_HEIGHT_320)
				{DrawTextBoxDown_240x320();}
			else if (res == Resolution.WIDTH_480_HEIGHT_640)
				{DrawTextBoxDown_480x640();}

		}

		protected void DrawTextBoxDown_240x320()
		{

			// Resting place below the question box: the 20-pixel box ends at y 218, just above the
			// buttons at y 220.
			AnswerTextBox.Location = new Point(7,198);
			HelpButton.Location = new Point(217,198);
			HelpButton.BringToFront();
			AnswerTextBox.BringToFront();
		}

		protected void DrawTextBoxDown_480x640()
		{
			// The 39-pixel box ends at y 434, above the buttons at y 439.
			AnswerTextBox.Location = new Point(15,395);
			HelpButton.Location = new Point(433,395);
			HelpButton.BringToFront();
			AnswerTextBox.BringToFront();
		}

		private void MoveControl(System.Windows.Forms.Control ctrl)
		{
			// The panel rectangle is read fresh on each call, so the control follows the
			// keyboard's current size and position.
			SIP.SIP_INFO SipInfo = SIP.GetSipInfo();
			Point newLocation = ctrl.Location;
			// Moves the control only if its bottom edge lies below the top of the keyboard. With
			// keyboard top 240, height 20 and container Y 26, the new Y is 240-20-26 = 194. The
			// test adds the container offset to the local Y, to compare it with the screen-space
			// keyboard top.
			if (newLocation.Y + ctrl.Size.Height + containerPosition.Y > SipInfo.rcSipRect.Top)
			{
				ctrl.Location = new Point(ctrl.Location.X,
										   SipInfo.rcSipRect.Top-ctrl.Size.Height-containerPosition.Y);                    
			}
			// The screen is invalidated whether or not the control moved.
			this.Invalidate();
		}

		private void KeyboardButton_Click(Object sender, EventArgs e)
		{
			// The panel is shown only when the system reports it available, but the ON bit is
			// recorded either way, so the moves below and later layouts treat the keyboard as
			// open.
			if(SIP.SipStatus() == SIP.SIP_STATUS_AVAILABLE)
			{
				SIP.SipShowIM(SIP.SIPF_ON);
			}
			sipStatus |= SIP.SIPF_ON;
			MainForm.getInstance().ActivateKeyboard();
			MoveControl(AnswerTextBox);
			MoveControl(HelpButton);
			this.Invalidate();			
		}

		private void SendAnswerButton_Click(Object sender, EventArgs e)
		{
			// A null Text becomes an empty string before sending.
			if(AnswerTextBox.Text == null)
			{
				AnswerTextBox.Text = "";
			}
			string answer = AnswerTextBox.Text;
			
			// The cast on the next line requires this screen's grandparent to be the MainForm;
			// otherwise it throws InvalidCastException.
			GPSMissionObj.AnswerQuest(RiddleMessage, answer);
			((MainForm)(this.Parent.Parent)).WaitForRiddleResult();
			
			// After sending, the keyboard is hidden if the panel is available; the next checkSIP
			// then sees the changed flags and moves the controls back.
			if(SIP.SipStatus() == SIP.SIP_STATUS_AVAILABLE)
			{
				SIP.SipShowIM(SIP.SIPF_OFF);
			}
			
			// Disabling the button also stops the Return key in ProcessKeyEvent from sending the
			// same answer again.
			SendAnswerButton.Enabled = false;
		}

		protected override void OnPaint(PaintEventArgs e)
		{

			// Only the two known resolutions paint; any other returns before the panel check, the
			// focus step and the title drawing.
			if(resolution == Resolution.WIDTH_480_HEIGHT_640)
			{
	            Paint_480x640(e);
			}
			else if(resolution == Resolution.WIDTH_240_HEIGHT_320)
			{
				Paint_240x320(e);
			}
			else 
			{
				return;
			}
			// Checking the panel on each paint lets the layout follow keyboard changes made
			// outside this screen.
			checkSIP();
		
			// take focus for the keyboard input
			if(!AnswerTextBox.Focused)
			{
				// Capture and Focus direct key input to the answer box whenever it does not
				// already have focus.
				AnswerTextBox.Capture = true;
				AnswerTextBox.Focus();
			}
			
			// The title is drawn last, over the header image, at the title label's position.
			e.Graphics.DrawString(TitleLabel.Text, GlobalDrawingObjects.defaultFont,
									GlobalDrawingObjects.textBrush, TitleLabel.Location.X,
									TitleLabel.Location.Y);
		}
	
		protected void Paint_240x320(PaintEventArgs e)
		{
			// Each image is drawn only if it loaded: the header at the top, the background from y
			// 25, and the separator at y 133 between the picture and the question.
			if(Header != null)
			{
				e.Graphics.DrawImage(Header,0,0);
			}
			if(Background != null)
			{
				e.Graphics.DrawImage(Background, 0,25);
			}
			if(Seperator != null)
			{
				e.Graphics.DrawImage(Seperator, 0,133);
			}
		}
		
		protected void Paint_480x640(PaintEventArgs e)
		{
			// Same order at double resolution: background from y 49, separator at y 268 between
			// the picture ending at 264 and the question at 274.
			if(Header != null)
			{
				e.Graphics.DrawImage(Header,0,0);
			}
			if(Background != null)
			{
				e.Graphics.DrawImage(Background, 0,49);
			}
			if(Seperator != null)
			{
				e.Graphics.DrawImage(Seperator, 0,268);
			}
		}
		
		protected override void OnPaintBackground(PaintEventArgs e)
		{
			// this control is special, see paint for the reasons
		}

		public override void RefreshMedia()
		{
			checkSIP();
			
			// Only a picture that IsDownloadingBitmap reports as still downloading is fetched
			// again and redrawn; the cast requires the image to be a Bitmap.
			if(Picture.Image != null)
			{
				if(ImageManager.GetInstance().IsDownloadingBitmap((Bitmap)Picture.Image))
				{
					Picture.Image = ImageManager.GetInstance().GetImage(RiddleMessage.ImageId);
					Picture.Invalidate();
				}
	
			}
		}
		
		private void checkSIP()
		{
			SIP.SIP_INFO info = SIP.GetSipInfo();
			// Any change in the flag word, not just the ON bit, triggers a new placement.
			if(info.fdwFlags != sipStatus)
			{
				sipStatus = info.fdwFlags;
				if((sipStatus & SIP.SIPF_ON)!=0)
				{
					MoveControl(AnswerTextBox);
					MoveControl(HelpButton);
				}
				else
				{
					// When the panel is off, the controls go back to their resting place and the
					// main form is told the keyboard is inactive.
					DrawTextBoxDown(resolution);
					MainForm.getInstance().DeactivateKeyboard();
				}
				this.Invalidate();
			}
		}
		
		public override void ProcessKeyEvent(KeyEventArgs e)
		{
			if(e.KeyCode == Keys.Return)
			{
				// Return with an empty answer opens the keyboard; with text it sends the answer,
				// unless one is already waiting for its result (the send button is disabled).
				// Every key, Return included, is then passed on to the question box.
				if(AnswerTextBox.Text.Equals(""))
				{
					KeyboardButton_Click(null,null);
				}
				else if(SendAnswerButton.Enabled)
				{
					SendAnswerButton_Click(null,null);
				}
			}	
			QuestionTextBox.ProcessKeyEvent(e);
		}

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
			// TextRiddleScreen
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.Name = "TextRiddleScreen_480_460";
			this.ResumeLayout(false);
		}
		#endregion
	}
}
