/*
 * Shows one riddle message from a MessageModel: its title, its text in a CustomTextbox and its
 * image in a stretched PictureBox, laid out for either a 240x320 or a 480x640 screen. The
 * constructor fills the controls from the message and then applies the resolution layout. That
 * layout positions the controls and loads the header, background and separator bitmaps. OnPaint
 * later draws those bitmaps at offsets that match the layout and writes the title text itself.
 * RefreshMedia fetches the image again while ImageManager still reports it as downloading, and key
 * events go to the riddle text box.
 */
using System.Drawing;
using System.Windows.Forms;
using ZalleRex;
using SeldeTor;
using AWEClientLibrary.WorldModel;

namespace GPSMissionWM5PPC
{
    public sealed class LocationRiddleScreen : BaseScreen
    {
        /// <summary>
        /// Disposed in Dispose only when it is not null; InitializeComponent here does not create
        /// it.
        /// </summary>
        private System.ComponentModel.IContainer components;

        private CustomTextbox RiddleText = null;
        private System.Windows.Forms.PictureBox RiddlePictureBox = null;
        /// <summary>
        /// The title label is never added to Controls. It only holds the text, font and position
        /// that OnPaint uses to draw the title by hand.
        /// </summary>
        private System.Windows.Forms.Label RiddleTitle = null;
        /// <summary>
        /// Kept so RefreshMedia can look the image up again by the message's ImageId.
        /// </summary>
        private MessageModel Message;

        /// <summary>
        /// These bitmaps are set by the Layout_ methods and are null until then; the paint methods
        /// skip any that are null.
        /// </summary>
        private System.Drawing.Bitmap Background = null;
        private System.Drawing.Bitmap Header = null;
        private System.Drawing.Bitmap Seperator = null;

        private GPSMission.GPSMission GPSMissionObj;

        /// <summary>
        /// Chooses which Paint_ method OnPaint uses. Any value other than the two handled ones
        /// paints nothing, not even the title.
        /// </summary>
        private Resolution resolution;
                
        #region Windows _form generated code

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
            this.SuspendLayout();
            // 
            // LocationRiddleScreen
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.Name = "LocationRiddleScreen";
            this.ResumeLayout(false);

        }
        #endregion

        public LocationRiddleScreen(GPSMission.GPSMission GPSMissionObj, Resolution res, MessageModel riddle)
        {
            this.GPSMissionObj = GPSMissionObj;
            this.Message = riddle;
            resolution = res;
            InitializeComponent();
            this.SuspendLayout();
            this.RiddleTitle = new System.Windows.Forms.Label();
            this.RiddleTitle.Text = riddle.MessageTitle;
            this.RiddleTitle.BackColor = GlobalDrawingObjects.BackgroundColor;
            this.RiddleTitle.ForeColor = GlobalDrawingObjects.TextColor;
            this.RiddleTitle.Font = GlobalDrawingObjects.defaultFont;
            // The text box receives the resolution and is the target of every forwarded key event.
            this.RiddleText = new CustomTextbox(resolution);
            this.RiddleText.Text = riddle.MessageText;
            this.RiddleText.BackColor = GlobalDrawingObjects.BackgroundColor;
            this.RiddleText.ForeColor = GlobalDrawingObjects.TextColor;
            this.RiddleText.Font = GlobalDrawingObjects.defaultFont;
            this.Controls.Add(this.RiddleText);
            this.RiddlePictureBox = new PictureBox();
            this.RiddlePictureBox.SizeMode = PictureBoxSizeMode.StretchImage;
            // The image comes by id from the shared ImageManager; RefreshMedia may replace it
            // later.
            this.RiddlePictureBox.Image = ImageManager.GetInstance().GetImage(riddle.ImageId);
            this.Controls.Add(this.RiddlePictureBox);
            // Layout runs only after all three controls exist, because the Layout_ overrides set
            // their locations and sizes.
            this.Layout(res);
            this.ResumeLayout();
        }

        protected override void Layout_240x320()
        {
            // On 240x320 the pieces stack vertically: the header from 0, the picture at y 25 with
            // height 147 ending at 172, the separator drawn at 173, and the text from 176 with
            // height 63 ending at 239.
            this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.screen_back_240x320.png");
            this.Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.status_header.png");
            this.Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.seperator.png");
            this.RiddleTitle.Location = new Point(25,3);
            this.RiddleTitle.Size = new Size(209, 14);
            this.RiddleText.Location = new Point(3, 176);
            this.RiddleText.Size = new Size(234, 63);
            this.RiddlePictureBox.Location = new Point(22, 25);
            this.RiddlePictureBox.Size = new Size(196, 147);
        }
        protected override void Layout_480x640()
        {
            // This is the same stack at double scale: the picture at y 49 plus 298 ends at 347,
            // where the separator is drawn, and the text starts at 352.
            this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.screen_back_480x640.png");
            this.Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.status_header.png");
            this.Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.seperator.png");
            this.RiddleTitle.Location = new Point(50, 5);
            this.RiddleTitle.Size = new Size(418, 28);
            this.RiddleText.Location = new Point(5, 352);
            this.RiddleText.Size = new Size(467, 126);
            this.RiddlePictureBox.Location = new Point(41, 49);
            this.RiddlePictureBox.Size = new Size(398, 298);
        }
        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            if (resolution == Resolution.WIDTH_480_HEIGHT_640)
            { Paint_480x640(e); }
            else if (resolution == Resolution.WIDTH_240_HEIGHT_320)
            { Paint_240x320(e); }
            else { return; }
            // Drawn last so the title sits on top of the header bitmap, at the label's location,
            // for example (25, 3) on 240x320.
            e.Graphics.DrawString(this.RiddleTitle.Text, this.RiddleTitle.Font, GlobalDrawingObjects.textBrush, this.RiddleTitle.Location.X, this.RiddleTitle.Location.Y); // finally paint title
        }

        protected void Paint_240x320(PaintEventArgs e) 
        {            
            // Draws the header first, then the background below it from y 25, then the separator
            // in the gap between picture and text.
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }
            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 25);
            }
            if (Seperator != null)
            {
                e.Graphics.DrawImage(Seperator, 0, 173);
            }
        }

        protected void Paint_480x640(PaintEventArgs e) 
        {
            // The offsets 49 and 347 match the top and bottom of the picture box in the 480x640
            // layout.
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }
            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 49);
            }
            if (Seperator != null)
            {
                e.Graphics.DrawImage(Seperator, 0, 347);
            }
        }

        public override void RefreshMedia()
        {
            // Nothing happens when no image is set. If ImageManager reports the shown bitmap as
            // still downloading, the image is fetched again by ImageId and the box is repainted;
            // otherwise the current image stays.
            if (this.RiddlePictureBox.Image != null)
            {
                if (ImageManager.GetInstance().IsDownloadingBitmap((Bitmap) this.RiddlePictureBox.Image ))
                {
                    this.RiddlePictureBox.Image = ImageManager.GetInstance().GetImage(this.Message.ImageId);
                    this.RiddlePictureBox.Invalidate();
                }
            }
        }

        public override void ProcessKeyEvent(KeyEventArgs e)
        {
            // Every key goes to the riddle text box; the screen handles none itself.
            this.RiddleText.ProcessKeyEvent(e);
        }
    }
}
