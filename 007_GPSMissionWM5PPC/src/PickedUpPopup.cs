/*
 * Shows a popup that tells the player how much gold was picked up, with a header, background and
 * gold icon drawn directly, plus a close button. The constructor builds the message box and
 * button, then Layout(res) loads the bitmaps and places the controls for the chosen resolution.
 * OnPaint uses the stored resolution to pick the matching painter, and on the first paint that
 * draws anything it plays a gold sound once. Enter closes the popup, and each key is also passed
 * on to the message box.
 */
using System;
using System.Windows.Forms;
using SeldeTor;
using ZalleRex;
using System.Drawing;

namespace GPSMissionWM5PPC
{
    public sealed class PickedUpPopup : PopupControl
    {
        #region Component Designer generated code

        private System.ComponentModel.IContainer components;

        private Label TitleLabel;

        private CustomTextbox MessageTextBox;

        private PBButton CloseButton;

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

        private Bitmap Background;
        private Bitmap Header;
        private Bitmap GoldIcon;
        /// <summary>
        /// Kept because OnPaint picks its painter from it on every repaint, long after the
        /// constructor's Layout call.
        /// </summary>
        private Resolution resolution;
        /// <summary>
        /// False until the first paint for a handled resolution; after that it stays true, so
        /// repaints do not play the sound again.
        /// </summary>
        private bool soundPlayed;

        public PickedUpPopup(Resolution res, int pickedUpGold)
        {
            resolution = res;
            //must be called for visual components
            InitializeComponent();
            this.SuspendLayout();

            MessageTextBox = new CustomTextbox(resolution);
            MessageTextBox.ForeColor = GlobalDrawingObjects.TextColor;
            MessageTextBox.BackColor = GlobalDrawingObjects.BackgroundColor;
            // For a pickedUpGold of 25 the text reads "You have picked up 25 gold!"; zero or
            // negative amounts are shown as given.
            MessageTextBox.Text = "You have picked up "+pickedUpGold.ToString()+" gold!";
            MessageTextBox.Font = GlobalDrawingObjects.defaultFont;
            this.Controls.Add(MessageTextBox); 

            TitleLabel = new Label();
            TitleLabel.ForeColor = Color.FromArgb(79,130,144);
            TitleLabel.Text = "Pickup line.";


                     

            CloseButton = new PBButton();
            CloseButton.Click += new EventHandler(CloseButton_Click);
            this.Controls.Add(CloseButton);
            // Runs after the controls exist, because both Layout_ methods set their locations,
            // sizes and button images.
            Layout(res);
            //must be called last always to establish definitions required for visual components
            this.ResumeLayout();

        }

        /// <summary>
        /// Does nothing; every bitmap here is loaded by the layout methods, not through
        /// ImageManager.
        /// </summary>
        public override void RefreshMedia()
        {
            
        }

       
        protected override void Layout_240x320()
        {

            // Loaded here and drawn by Paint_240x320 at fixed offsets.
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.background_blue.png");
            Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.pickup_header.png");
            GoldIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.pickup_icon.png");

            // The message box spans y 210 to 271, just above the close button at 276 to 296.
            MessageTextBox.Location = new Point(12, 210);
            MessageTextBox.Size = new Size(216, 61);

            TitleLabel.Location = new Point(28, 100);
            TitleLabel.Size = new Size(184, 53);
            
            CloseButton.Location = new Point(3, 276);
            CloseButton.Size = new Size(233, 20);
            CloseButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_blue_240x320.png");
            CloseButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_blue_pressed_240x320.png");
        }


  

        protected override void Layout_480x640()
        {
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.background_blue.png"); 
            Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.pickup_header.png");
            GoldIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.pickup_icon.png");

            // Positions are about twice the 240x320 ones, for example the message box at 25,420
            // against 12,210 and the close button at y 553 against 276.
            MessageTextBox.Location = new Point(25, 420);
            MessageTextBox.Size = new Size(430, 123);

            TitleLabel.Location = new Point(55, 200);
            TitleLabel.Size = new Size(369, 106);
           
            CloseButton.Location = new Point(7, 553);
            CloseButton.Size = new Size(466, 40);
            CloseButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_blue_480x640.png");
            CloseButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_blue_pressed_480x640.png");
        }



        // Summary:
        //     Describes back button press
        private void CloseButton_Click(object sender, EventArgs e)
        {
            OnClose();

        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // Only the two handled resolutions are painted; any other value returns before the
            // sound check, so neither drawing nor sound happens.
            if (resolution == Resolution.WIDTH_480_HEIGHT_640)
            {
                Paint_480x640(e);
                
            }
            else if (resolution == Resolution.WIDTH_240_HEIGHT_320)
            {
                Paint_240x320(e);
                
            }
            else { 
                return; 
            }

            // Because the sound is tied to the first paint that draws, it plays when the popup is
            // first shown rather than when it is constructed.
            if (!soundPlayed)
            {
                SoundManager.GetInstance().PlaySound("found_gold.mp3");
                soundPlayed = true;
            }

        }

        protected void Paint_240x320(PaintEventArgs e)
        {

            // Order matters: the header is drawn at the top, then the background from y 94, then
            // the icon on top of the background at 66,98, 4 px below its top edge.
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }


            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 94);
            }

            if (GoldIcon != null)
            {
                e.Graphics.DrawImage(GoldIcon, 66, 98);
            }
            
        }

        protected void Paint_480x640(PaintEventArgs e)
        {

            // Same order as the 240x320 painter, with the background from y 137 and the icon at
            // 157,146, 9 px below the background's top edge.
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }


            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 137);
            }

            if (GoldIcon != null)
            {
                e.Graphics.DrawImage(GoldIcon, 157, 146);
            }
        }

        public override void ProcessKeyEvent(KeyEventArgs e)
        {
            // Enter takes the same close path as the button, passing a null sender and arguments
            // that the handler ignores.
            if (e.KeyCode == Keys.Enter)
            {
                CloseButton_Click(null, null);
            }

            // The close call comes first, and then every key, Enter included, still reaches the
            // message box.
            MessageTextBox.ProcessKeyEvent(e);
        }
    }
}
