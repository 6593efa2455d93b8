/*
 * Shows one message as a popup: its title, text and image in labels and a picture box, over a
 * background bitmap chosen by resolution, with a close button. The constructor builds the controls
 * from the MessageModel, then Layout(res) runs one of the two Layout_ methods, which place the
 * controls and load the background and button bitmaps. OnPaint draws only that background. Both
 * the close button and the Enter key end in OnClose, and RefreshMedia asks for the image again
 * while the one shown is still reported as downloading.
 */
using System;
using System.Windows.Forms;
using AWEClientLibrary.WorldModel;
using SeldeTor;
using ZalleRex;
using System.Drawing;

namespace GPSMissionWM5PPC
{
    public sealed class NormalPopup : PopupControl
    {
        #region Component Designer generated code

        private System.ComponentModel.IContainer components;

        private Label TextLabel;

        private PictureBox Picture;          

        private PBButton CloseButton;

        private Label TitleLabel;

        /// <summary>
        /// Kept after construction because RefreshMedia needs its ImageId to fetch the image again.
        /// </summary>
        private MessageModel Message;

        /// <summary>
        /// Null until a Layout_ method runs; a resolution other than the two handled ones leaves it
        /// null, and OnPaint then draws nothing.
        /// </summary>
        private Bitmap Background;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }
        #endregion

        public NormalPopup(Resolution res, AWEClientLibrary.WorldModel.MessageModel message)
        {
            
            Message = message;

            
            InitializeComponent();
            // Layout is suspended while the four controls are created and positioned, so they are
            // laid out once on ResumeLayout.
            this.SuspendLayout();

            TitleLabel = new Label();
            TitleLabel.Text = message.MessageTitle;
            TitleLabel.BackColor = GlobalDrawingObjects.BackgroundColor;
            TitleLabel.ForeColor = GlobalDrawingObjects.TextColor;
            this.Controls.Add(TitleLabel);


            TextLabel = new Label();
            TextLabel.Text = message.MessageText;
            TextLabel.BackColor = GlobalDrawingObjects.BackgroundColor;
            TextLabel.ForeColor = GlobalDrawingObjects.TextColor;
            this.Controls.Add(TextLabel);

            Picture = new PictureBox();
            Picture.SizeMode = PictureBoxSizeMode.StretchImage;
            // The image returned here may still be one that is downloading; RefreshMedia can
            // replace it later.
            Picture.Image = ImageManager.GetInstance().GetImage(message.ImageId);
            this.Controls.Add(Picture);

            CloseButton = new PBButton();
            CloseButton.Click += new EventHandler(CloseButton_Click);
            this.Controls.Add(CloseButton);

            Layout(res);
            
            this.ResumeLayout();
        }

        public override void RefreshMedia()
        {
            // Only a non-null image that ImageManager still reports as downloading is replaced; in
            // every other case the call does nothing. The cast expects the picture to hold a
            // Bitmap.
            if (Picture.Image!=null && ImageManager.GetInstance().IsDownloadingBitmap((Bitmap)Picture.Image))
            {
                Picture.Image = ImageManager.GetInstance().GetImage(Message.ImageId);
                // Makes the picture box repaint with the newly fetched image.
                Picture.Invalidate();
            }
        }


        protected override void Layout_240x320()
        {
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.normal_back_240x320.png");

            // Controls are stacked top to bottom: title from 95 to 115, picture from 125 to 212,
            // text from 224 to 271 and close button from 276 to 296.
            TitleLabel.Location = new Point(8, 95);
            TitleLabel.Size = new Size(222, 20);

            TextLabel.Location = new Point(8, 224);
            TextLabel.Size = new Size(222, 47);


            // The 133-wide picture starts at x 53, leaving 53 px to its left and 54 px to its
            // right on a 240-wide screen, so it is centered; the 480x640 layout does the same with
            // 106 and 107.
            Picture.Location = new Point(53, 125);
            Picture.Size = new Size(133, 87);

            CloseButton.Location = new Point(3, 276);
            CloseButton.Size = new Size(233, 20);

            CloseButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_240x320.png");
            CloseButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_pressed_240x320.png");


        }



        protected override void Layout_480x640()
        {
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.normal_back_480x640.png");


            TitleLabel.Location = new Point(17, 190);
            TitleLabel.Size = new Size(443, 40);

            TextLabel.Location = new Point(17, 448);
            TextLabel.Size = new Size(443, 95);

            Picture.Location = new Point(106, 250);
            Picture.Size = new Size(267, 174);


            CloseButton.Location = new Point(7, 553);
            CloseButton.Size = new Size(466, 40);

            CloseButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_480x640.png");
            CloseButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_pressed_480x640.png");
        }



        // Summary:
        //     Describes back button press
        private void CloseButton_Click(object sender, EventArgs e)
        {
            OnClose();

        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (Background != null)
            {
                // Child controls paint themselves, so only the background is drawn here, at the
                // top-left corner.
                e.Graphics.DrawImage(Background, 0, 0);
            }
        }

        public override void ProcessKeyEvent(KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                // Enter takes the same close path as tapping the button; the handler ignores its
                // null sender and arguments.
                CloseButton_Click(null, null);
            }
        }


    }
}
