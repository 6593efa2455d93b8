/*
 * Shows a popup with a confirmation icon, a single message line, a text block and one button that
 * closes it. The constructor stores both strings and the resolution, builds the button and calls
 * Layout. The resolution-specific overrides load the header, background and icon bitmaps and place
 * the button. OnPaint draws the layout for the stored resolution and plays an OK sound the first
 * time it draws anything. Pressing Return has the same effect as the button.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using ZalleRex;
using SeldeTor;

namespace GPSMissionWM5PPC
{
	public class OKPopup : PopupControl
	{
		#region Variablen
		/// <summary>
		/// Set after the first paint that draws a layout, so later repaints do not replay ok.mp3.
		/// </summary>
		private bool soundPlayed;
		private Bitmap Header;
		private Bitmap Background;
		private Bitmap OKImg;

		private PBButton CloseButton;

		/// <summary>
		/// Message is drawn as one line with DrawString. The text is drawn through DrawText into a
		/// bounded box.
		/// </summary>
		private string Message;
		private string text;

		#endregion

		private Resolution resolution;
		private System.ComponentModel.IContainer components;
	
		public OKPopup(string message, string text, Resolution res)
			: base()
		{
			Message = message;
			this.text = text;
			resolution = res;
			InitializeComponent();

			this.SuspendLayout();

			// The button is created before Layout(res) because the Layout_ overrides set its
			// position, size and images.
			CloseButton = new PBButton();
			CloseButton.Click += new EventHandler(CloseButton_Click);
			this.Controls.Add(CloseButton);

			this.Layout(res);
			this.ResumeLayout();
		}

		// =======================================================================

		private void CloseButton_Click(object sender, EventArgs e)
		{
			// The button and the Return key both end up here.
			this.OnClose();
		}


		// =======================================================================
		
		protected override void Layout_240x320()
		{
			this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.background_blue.png");
			this.Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.pickup_header.png");
			this.OKImg = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.ok_icon.png");

			// In the 240x320 layout, the button spans y 276 to 296, below the header, background
			// and icon drawn by Paint_240x320.
			CloseButton.Location = new Point(3, 276);
			CloseButton.Size = new Size(233,20);
			CloseButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_blue_240x320.png");
			CloseButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_blue_pressed_240x320.png");
		}

		// =======================================================================

		protected override void Layout_480x640()
		{
			this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.background_blue.png");
			this.Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.pickup_header.png");
			this.OKImg = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.ok_icon.png");

			CloseButton.Location = new Point(7, 553);
			CloseButton.Size = new Size(466, 40);
			CloseButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_blue_480x640.png");
			CloseButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_blue_pressed_480x640.png");
		}
		// =======================================================================

		protected override void OnPaintBackground(PaintEventArgs e)
		{
		}

		// =======================================================================

		protected override void OnPaint(PaintEventArgs e)
		{

			// An unsupported resolution returns before the sound block, so nothing is drawn and no
			// sound plays.
			if (resolution == Resolution.WIDTH_480_HEIGHT_640)
				Paint_480x640(e);
			else if (resolution == Resolution.WIDTH_240_HEIGHT_320)
				Paint_240x320(e);
			else
				return;

			// The sound follows the first drawn frame, not construction, so it plays when the
			// popup first appears on screen.
			if (!soundPlayed)
			{
				SoundManager.GetInstance().PlaySound("ok.mp3");
				soundPlayed = true;
			}
		}

		// =======================================================================

		protected void Paint_240x320(PaintEventArgs e)
		{
			if (Header != null)
				e.Graphics.DrawImage(Header, 0, 0);

			// The background starts at y 94, beneath the header. The icon, the message line at y
			// 225 and the text box at y 245 are drawn over it.
			if (Background != null)
				e.Graphics.DrawImage(Background, 0, 94);

			if (OKImg != null)
				e.Graphics.DrawImage(OKImg, 65, 118);


			e.Graphics.DrawString(this.Message, GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.popupTextBrush, 10.0f, 225);
			DrawText(new string[] {text}, e.Graphics, GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.popupTextBrush, new Point(10, 245), new Size(220, 30));
		}

		// =======================================================================

		protected void Paint_480x640(PaintEventArgs e)
		{
			if (Header != null)
				e.Graphics.DrawImage(Header, 0, 0);

			// The 480x640 background starts at y 137. The message line is at y 445 and the text
			// box (440x60) is at y 490.
			if (Background != null)
				e.Graphics.DrawImage(Background, 0, 137);

			if (OKImg != null)
				e.Graphics.DrawImage(OKImg, 134, 208);


			e.Graphics.DrawString(this.Message, GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.popupTextBrush, 20.0f, 445);
			DrawText(new string[] {text}, e.Graphics, GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.popupTextBrush, new Point(20, 490), new Size(440, 60));
		}

		// =======================================================================

		public override void RefreshMedia()
		{
		}

		// =======================================================================

		public override void ProcessKeyEvent(KeyEventArgs e)
		{
			// Return closes the popup. All other keys are ignored.
			if (e.KeyCode == Keys.Return)
			{
				this.CloseButton_Click(null, null);
			}
		}

		// =======================================================================
		// =======================================================================
		// Dispose
		// =======================================================================
		protected override void Dispose( bool disposing )
		{
			// components is created in InitializeComponent, so it is normally non-null here.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Komponenten-Designer generierter Code
		/// <summary> 
		/// Erforderliche Methode für die Designerunterstützung. 
		/// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
		}
		#endregion
	}
}
