/*
 * Shows the result of a riddle: failed, solved, or a checkpoint reached. The constructor stores
 * the message and the two flags, then builds the message text box, title label and close button.
 * It then calls Layout; the resolution-specific overrides choose the header and artwork from the
 * flags. OnPaint draws those bitmaps for the two supported resolutions and, on its first
 * successful paint, plays the matching sound. The close button and the Return key both end in
 * OnClose.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using SeldeTor;
using AWEClientLibrary.WorldModel;

namespace GPSMissionWM5PPC
{
    public sealed class RiddleResultPopup : PopupControl
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.Label TitleLabel;
        private CustomTextbox MessageTextBox;
        private PBButton CloseButton;

        private MessageModel Message;
        private Bitmap Background;
        private Bitmap Header;
        /// <summary>
        /// Pokal, FailedImg and CheckpointImg stay null unless the flags select them, and the
        /// Paint_ methods skip null bitmaps, so only the chosen artwork appears.
        /// </summary>
        private Bitmap Pokal;
        private Bitmap FailedImg;
        private Bitmap CheckpointImg;
        /// <summary>
        /// Failed and Checkpoint are fixed at construction; they decide the artwork in the Layout_
        /// overrides and the sound in OnPaint.
        /// </summary>
        private bool Failed;
        private bool Checkpoint;
        /// <summary>
        /// Lets the result sound play once, on the first paint that reaches a supported resolution.
        /// </summary>
        private bool soundPlayed = false;

        private Resolution resolution;

        protected override void Dispose(bool disposing)
        {
            if ( disposing )
            {
                if (components != null) 
                {
                    components.Dispose();
                }
                // imageAttributes comes from its field initializer, so it always exists here.
                imageAttributes.Dispose();
            }
            base.Dispose( disposing );
        }
		
        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// Initialized before the constructor body runs, so the constructor's SetColorKey call can
        /// use it.
        /// </summary>
        System.Drawing.Imaging.ImageAttributes imageAttributes = new ImageAttributes();
        
        public RiddleResultPopup(Resolution res, MessageModel message, bool failed, bool checkpoint)
        {
            this.Message = message;
            this.Failed = failed;
            this.Checkpoint = checkpoint;
            this.resolution = res;

            InitializeComponent();
            SuspendLayout();

            MessageTextBox = new CustomTextbox(this.resolution);
            MessageTextBox.ForeColor = GlobalDrawingObjects.TextColor;
            MessageTextBox.BackColor = GlobalDrawingObjects.BackgroundColor;
            // The message's text and title are read directly here, so message must not be null.
            MessageTextBox.Text = message.MessageText;
            MessageTextBox.Font = GlobalDrawingObjects.defaultFont;

            this.Controls.Add(MessageTextBox);

            TitleLabel  = new System.Windows.Forms.Label();
            TitleLabel.Text = message.MessageTitle;
            TitleLabel.Font = GlobalDrawingObjects.defaultFont;
            
            // CloseButton gets its images and bounds in the Layout_ overrides called next.
            CloseButton = new PBButton();
            CloseButton.Click += new EventHandler(CloseButton_Click);
            this.Controls.Add(CloseButton);

            // Has to follow the creation of MessageTextBox and CloseButton, which the Layout_
            // overrides position and fill with images.
            Layout(res);
            // Pixels of the global transparent colour would be keyed out by imageAttributes, but no
            // DrawImage call here passes them.
            this.imageAttributes.SetColorKey(SeldeTor.GlobalDrawingObjects.globalTransparentColor, SeldeTor.GlobalDrawingObjects.globalTransparentColor);

            ResumeLayout();
        }

        public override void RefreshMedia()
        {
        }

        override protected void Layout_240x320()
        {
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.background_blue.png");
            // Failed loads the failed header, Pokal and the FailedImg overlay. Success without a
            // checkpoint loads the success header and Pokal. A checkpoint loads the checkpoint
            // header and CheckpointImg. When both flags are true, Failed wins here.
            if (Failed)
            {
                Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.challenge_failed_header.png");
                Pokal = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.pokal.png");
                FailedImg = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.failed.png");
            }
            else
            {
                if (!Checkpoint)
                {
                    Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.challenge_success_header.png");
                    Pokal = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.pokal.png");
                }
                else {
                    Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.challenge_checkpoint.png");
                    CheckpointImg = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.checkpoint.png");
                }
            }

            MessageTextBox.Location = new System.Drawing.Point(12, 189);
            MessageTextBox.Size = new System.Drawing.Size(216, 83);
            TitleLabel.Location = new System.Drawing.Point(28, 78);
            TitleLabel.Size = new System.Drawing.Size(184, 53);

            // The close button fills the bottom row from y 276, just below the text box, which
            // ends at 189+83=272.
            CloseButton.Location = new System.Drawing.Point(3, 276);
            CloseButton.Size = new System.Drawing.Size(233, 20);
            CloseButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_blue_240x320.png");
            CloseButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_blue_pressed_240x320.png");
        }

        override protected void Layout_480x640()
        {
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.background_blue.png");
            if (Failed)
            {
                Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.challenge_failed_header.png");
                Pokal = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.pokal.png");
                FailedImg = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.failed.png");
            }
            else
            {
                if (!Checkpoint)
                {
                    Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.challenge_success_header.png");
                    Pokal = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.pokal.png");
                }
                else {
                    Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.challenge_checkpoint.png");
                    CheckpointImg = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.checkpoint.png");

                }
            }

            MessageTextBox.Location = new System.Drawing.Point(25, 377);
            MessageTextBox.Size = new System.Drawing.Size(430, 166);
            TitleLabel.Location = new System.Drawing.Point(55, 157);
            TitleLabel.Size = new System.Drawing.Size(369, 106);

            // The same arrangement at double scale: the text box ends at 377+166=543 and the
            // button starts at 553.
            CloseButton.Location = new System.Drawing.Point(7, 553);
            CloseButton.Size = new System.Drawing.Size(466, 40);
            CloseButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_blue_480x640.png");
            CloseButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_blue_pressed_480x640.png");
        }

        void CloseButton_Click(object sender, EventArgs e)
        {
            OnClose();
        }

        /// <summary>
        /// Only the 480x640 and 240x320 layouts are painted; any other resolution returns early, so
        /// nothing is drawn and no sound plays.
        /// </summary>
        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            if (resolution == Resolution.WIDTH_480_HEIGHT_640)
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
            // Exactly one of the three branches matches any flag combination. Checkpoint is tested
            // first, so with both flags true the checkpoint sound plays even though Layout loaded
            // the failed artwork.
            if (!soundPlayed)
            {
                if (Checkpoint)
                {
                    ZalleRex.SoundManager.GetInstance().PlaySound("check_reached.mp3");
                }
                else if (Failed && !Checkpoint)
                {
                    ZalleRex.SoundManager.GetInstance().PlaySound("riddle_failed.mp3");
                }
                else if (!Failed && !Checkpoint)
                {
                    ZalleRex.SoundManager.GetInstance().PlaySound("riddle_solved.mp3");
                }
                soundPlayed = true;
            }
        }

        protected void Paint_240x320(System.Windows.Forms.PaintEventArgs e)
        {
            if (Header != null)
            {
                // Header at the top and the background from y 69; the artwork is then layered in
                // draw order.
                e.Graphics.DrawImage(Header, 0, 0);
            }
            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 69);
            }

            if (Pokal != null)
            {
                e.Graphics.DrawImage(Pokal, 73, 69);
            }

            // FailedImg is drawn after Pokal, so at (59,101) it lies over the Pokal drawn at
            // (73,69).
            if (FailedImg != null)
            {
                e.Graphics.DrawImage(FailedImg, 59, 101);
            }

            if (CheckpointImg != null)
            {
                // CheckpointImg is loaded only on the non-failed checkpoint branch, where Pokal is
                // not, so the two are never drawn together.
                e.Graphics.DrawImage(CheckpointImg, 70, 78);
            }
        }
        protected void Paint_480x640(System.Windows.Forms.PaintEventArgs e)
        {
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }
            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 137);
            }

            if (Pokal != null)
            {
                e.Graphics.DrawImage(Pokal, 169, 156);
            }

            // As in Paint_240x320, FailedImg at (149,219) is drawn over the Pokal at (169,156).
            if (FailedImg != null)
            {
                e.Graphics.DrawImage(FailedImg, 149, 219);
            }

            if (CheckpointImg != null)
            {
                e.Graphics.DrawImage(CheckpointImg, 150, 156);
            }

        }

        public override void ProcessKeyEvent(System.Windows.Forms.KeyEventArgs e)
        {
            // Return acts as the close button; every key, Return included, is then forwarded to
            // the text box.
            if (e.KeyCode == System.Windows.Forms.Keys.Return)
            {
                CloseButton_Click(null, null);
            }
            MessageTextBox.ProcessKeyEvent(e);
        }
    }
}
