/*
 * Shows one quest's details in a popup: its image, a description box, a five-star rating and its
 * name, with Back and Start buttons. The constructor subscribes to the mission's NewRiddle event,
 * builds the child controls and calls Layout(res). Only after that does it set the star images,
 * using icons that only the Layout_ overrides assign. Start asks for confirmation past 2 km, then
 * locks the buttons and calls EnterQuest. The popup closes once NewRiddle fires and CurrentRiddle
 * is set, and both that path and Back unsubscribe before OnClose. OnPaint draws the chrome for the
 * resolution and then the truncated quest name at TopMargin.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using ZalleRex;
using SeldeTor;
using AWEClientLibrary.WorldModel;
using GPSMission;

namespace GPSMissionWM5PPC
{
    internal class MissionDetailPopup : PopupControl
    {
        System.Drawing.Bitmap Background;
        System.Drawing.Bitmap Header;
        System.Drawing.Bitmap Seperator;

        PBButton BackButton;
        PBButton StartButton;

        System.Drawing.Bitmap StarIcon;
        System.Drawing.Bitmap NoStarIcon;
        PictureBox[] Stars;

        PictureBox Picture;

        WorldObject Quest;

        CustomTextbox QuestText;

        System.Drawing.Bitmap PinIcon;

        /// <summary>
        /// Y position of the title row drawn in OnPaint; each Layout_ override resets it, to 39 or
        /// 75.
        /// </summary>
        int TopMargin = 39;

        GPSMission.GPSMission GPSMissionObj;

        /// <summary>
        /// Set true while an EnterQuest request is outstanding and cleared once a riddle arrives.
        /// </summary>
        bool waiting = false;

        /// <summary>
        /// Signature used to post CheckQuestStatus through BeginInvoke.
        /// </summary>
        delegate void CheckQuestStatusDelegate();

        Resolution resolution;

        public MissionDetailPopup(GPSMission.GPSMission gpsmission, WorldObject quest, Resolution res)
        {
            GPSMissionObj = gpsmission;
            Quest = quest;
            resolution = res;

            // Stays subscribed until BackButton_Click or a successful CheckQuestStatus removes it;
            // these are the two removal points in this class.
            GPSMissionObj.NewRiddle += new GPSMission.GPSMissionGeneralUpdateHandler(GPSMissionObj_NewRiddle);

            this.SuspendLayout();

            BackButton = new PBButton();
            BackButton.Click += new EventHandler(BackButton_Click);
            this.Controls.Add(BackButton);
            BackButton.Enabled = true;
            
            StartButton = new PBButton();
            StartButton.Click += new EventHandler(StartButton_Click);
            this.Controls.Add(StartButton);
            StartButton.Enabled = true;

            // Five slots, one per rating level from RATING1 to RATING5; their positions and sizes
            // are set in the Layout_ overrides.
            Stars = new PictureBox[5];
            for (int i = 0; i <= Stars.GetUpperBound(0); i++)
            {
                Stars[i] = new PictureBox();
                this.Controls.Add(Stars[i]);
            }

            Picture = new System.Windows.Forms.PictureBox();
            Picture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            // The returned image may still be a download in progress; RefreshMedia swaps it once
            // ImageManager no longer reports it as downloading.
            Picture.Image = ImageManager.GetInstance().GetImage(Quest.GetImageId());
            this.Controls.Add(Picture);

            QuestText = new CustomTextbox(resolution);
            QuestText.BackColor = GlobalDrawingObjects.PopupBackgroundColor;
            QuestText.ForeColor = GlobalDrawingObjects.PopupTextColor;
            QuestText.Text = Quest.GetDescription();
            QuestText.Font = GlobalDrawingObjects.defaultFont;
            this.Controls.Add(QuestText);

            Layout(res);

            // StarIcon and NoStarIcon are null until a Layout_ override loads them, so this runs
            // after Layout(res). For RATING3, slots 0 to 2 get a star and slots 3 and 4 an empty
            // star.
            int starnumber = GetStarNumber(Quest);
            for (int i = 0; i <= Stars.GetUpperBound(0); i++)
            {
                if (i < starnumber)
                {
                    Stars[i].Image = StarIcon;
                }
                else
                {
                    Stars[i].Image = NoStarIcon;
                }
            }

            this.ResumeLayout();
        }

        /// <summary>
        /// Checks the rating modifiers from RATING1 upward and maps the first match to 1 to 5
        /// stars, so the lowest rating wins when several are present. With no modifier list, or
        /// none of the five ratings in it, the result is 2.
        /// </summary>
        private int GetStarNumber(WorldObject quest)
        {
            int starnumber = 2;

            if (quest.GetRenderModifiers() != null)
            {
                if (quest.GetRenderModifiers().Contains(RenderModifier.RATING1))
                {
                    starnumber = 1;
                }
                else if (quest.GetRenderModifiers().Contains(RenderModifier.RATING2))
                {
                    starnumber = 2;
                }
                else if (quest.GetRenderModifiers().Contains(RenderModifier.RATING3))
                {
                    starnumber = 3;
                }
                else if (quest.GetRenderModifiers().Contains(RenderModifier.RATING4))
                {
                    starnumber = 4;
                }
                else if (quest.GetRenderModifiers().Contains(RenderModifier.RATING5))
                {
                    starnumber = 5;
                }
            }

            return starnumber;
        }

        void GPSMissionObj_NewRiddle()
        {
            // BeginInvoke queues CheckQuestStatus on this control's UI thread, so the cursor
            // change and the close happen there whichever thread raises NewRiddle.
            this.BeginInvoke(new CheckQuestStatusDelegate(CheckQuestStatus));
        }

        private void CheckQuestStatus() 
        {
            AWEClientLibrary.WorldModel.Quest riddle = GPSMissionObj.CurrentRiddle;

            // While CurrentRiddle is still null the popup stays open with both buttons disabled
            // and waits for a later NewRiddle.
            if (riddle != null)
            {
                // Removing a freshly built delegate works because delegates compare equal by
                // target and method; after this, later NewRiddle events no longer call this popup.
                GPSMissionObj.NewRiddle -= new GPSMissionGeneralUpdateHandler(GPSMissionObj_NewRiddle);
                waiting = false;

                Cursor.Current = Cursors.Default;

                OnClose();
            }
        }

        void StartButton_Click(object sender, EventArgs e)
        {
            double distance = Quest.GetDistanceTo(GPSMissionObj.GetPosition()).ToKilometers().Value;
         
            // Past 2 km the user must confirm. A distance of 3.46 km, for example, shows as "3.5
            // km". The default button is No, and any answer other than Yes behaves exactly like
            // Back.
            if (distance > 2.0)
            {
                DialogResult result = MessageBox.Show("This Mission is " + distance.ToString("0.0") + " km away. Do you realy want to enter this mission?",
                                               "Distance Warning",
                                               MessageBoxButtons.YesNo,
                                               MessageBoxIcon.Question,
                                               MessageBoxDefaultButton.Button2);
                if (result != DialogResult.Yes)
                {
                    BackButton_Click(null, null);
                    return;
                }
            }
            
            // The buttons stay disabled and the wait cursor stays on until CheckQuestStatus sees a
            // riddle. Success is learned through NewRiddle, not from EnterQuest's return.
            waiting = true;
            StartButton.Enabled = false;
            BackButton.Enabled = false;
            Cursor.Current = Cursors.WaitCursor;
            GPSMissionObj.EnterQuest(Quest);
        }

        void BackButton_Click(object sender, EventArgs e)
        {
            // Unsubscribes before closing so that a riddle arriving later does not reach the
            // closed popup.
            GPSMissionObj.NewRiddle -= new GPSMissionGeneralUpdateHandler(GPSMissionObj_NewRiddle);
            OnClose();
        }

        /// <summary>
        /// Loads the 240x320 bitmaps and places every child. The buttons split the bottom row at
        /// x=120, and the description box fills the space between the picture and the rating row.
        /// </summary>
        protected override void Layout_240x320()
        {
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.background_blue.png");
            Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.mission_detail_header.png");
            Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.seperator.png");
            StarIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.star_icon_240x320.png");
            NoStarIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.nostar_icon_240x320.png");
            PinIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.pin_small_240x320.png");

            TopMargin = 39;

            Picture.Location = new Point(59, 75);
            Picture.Size = new Size(122, 92);

            QuestText.Location = new Point(5, 177);
            QuestText.Size = new Size(230, 67);

            BackButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_small_240x320.png");
            BackButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_small_pressed_240x320.png");
            BackButton.Location = new Point(4, 275);
            BackButton.Size = new Size(116, 21);

            StartButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.start_button_small_240x320.png");
            StartButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.start_button_small_pressed_240x320.png");
            StartButton.Location = new Point(120, 275);
            StartButton.Size = new Size(116, 21);

            for (int i = 0; i <= Stars.GetUpperBound(0); i++)
            {
                // Stars step 20 pixels from x=65, so the fifth star starts at x=145.
                Stars[i].Location = new Point(65 + i * 20, 250);
                Stars[i].Size = new Size(16, 16);
            }
        }

        /// <summary>
        /// The same arrangement at 480x640, roughly doubled: buttons split at x=241, and stars step
        /// 40 pixels from x=114.
        /// </summary>
        protected override void Layout_480x640()
        {
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.background_blue.png");
            Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.mission_detail_header.png");
            Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.seperator.png");
            StarIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.star_icon_480x640.png");
            NoStarIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.nostar_icon_480x640.png");
            PinIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.pin_small_480x640.png");

            TopMargin = 75;

            Picture.Location = new Point(132, 133);
            Picture.Size = new Size(216, 162);

            QuestText.Location = new Point(8, 305);
            QuestText.Size = new Size(464, 189);

            BackButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_small_480x640.png");
            BackButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_small_pressed_480x640.png");
            BackButton.Location = new Point(7, 553);
            BackButton.Size = new Size(232, 40);

            StartButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.start_button_small_480x640.png");
            StartButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.start_button_small_pressed_480x640.png");
            StartButton.Location = new Point(241, 553);
            StartButton.Size = new Size(232, 40);

            for (int i = 0; i <= Stars.GetUpperBound(0); i++)
            {
                Stars[i].Location = new Point(114 + i * 40, 505);
                Stars[i].Size = new Size(32, 31);
            }
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <summary>
        /// Left empty so the default background fill is skipped; OnPaint draws the header and
        /// background bitmaps itself.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
        }

        protected override void OnPaint(PaintEventArgs e)
        {

            // Only the two known resolutions are painted. Any other returns before the title row,
            // so nothing is drawn.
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

            string mapInfo = "";
            // The right-hand info column's width is measured from the padded mapInfo text; the pin
            // and the quest name are placed to its left.
            int mapInfoWidth = (int)e.Graphics.MeasureString("  " + mapInfo + " ", GlobalDrawingObjects.defaultFont).Width;
            e.Graphics.DrawString(" " + mapInfo + "  ", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, this.Width - mapInfoWidth, TopMargin);
            if (Quest.GetRenderModifiers() != null && Quest.GetRenderModifiers().Contains(RenderModifier.SUBSCRIBED))
            {
                // The pin is drawn only for SUBSCRIBED quests, right-aligned against the info
                // column.
                e.Graphics.DrawImage(PinIcon, this.Width - mapInfoWidth - PinIcon.Width, TopMargin);
            }
            // The pin's width is reserved even when no pin is drawn, so the name's cut-off point
            // does not depend on subscription.
            string textToGo = GetTruncatedString("  " + Quest.GetNiceName(), this.Width - mapInfoWidth - PinIcon.Width, e.Graphics);
            e.Graphics.DrawString(textToGo, GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 0, TopMargin);
        }

        protected void Paint_240x320(PaintEventArgs e)
        {
            if (Header != null) e.Graphics.DrawImage(Header, 0, 0);
            if (Background != null) e.Graphics.DrawImage(Background, 0, 66);

            // Dark band behind the rating row, framed by the two separator lines drawn next.
            e.Graphics.FillRectangle(GlobalDrawingObjects.darkGreyBrush, new Rectangle(3, 246, 273, 51));

            if (Seperator != null)
            {
                e.Graphics.DrawImage(Seperator, 0, 245);
                e.Graphics.DrawImage(Seperator, 0, 271);
            }

            e.Graphics.DrawString("Rating:", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 12 + 1, 250 + 1);
        }

        protected void Paint_480x640(PaintEventArgs e)
        {
            if (Header != null) e.Graphics.DrawImage(Header, 0, 0);
            if (Background != null) e.Graphics.DrawImage(Background, 0, 131);

            e.Graphics.FillRectangle(GlobalDrawingObjects.darkGreyBrush, new Rectangle(5, 500, 470, 95));

            if (Seperator != null)
            {
                e.Graphics.DrawImage(Seperator, 0, 497);
                e.Graphics.DrawImage(Seperator, 0, 546);
            }

            e.Graphics.DrawString("Rating:", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 20 + 1, 503 + 1);
        }

        /// <summary>
        /// Appends one character at a time and adds up their measured widths. As soon as the sum
        /// exceeds width, it drops the last four collected characters and appends "...".
        /// </summary>
        private string GetTruncatedString(string text, int width, Graphics graphics)
        {
            char[] charArray = text.ToCharArray();
            int Measure = 0;
            string Result = "";
            for (int i = 0; i <= charArray.GetUpperBound(0); i++)
            {
                Result = Result + charArray[i];
                // Each character is measured alone and its width truncated to an int, so the sum
                // can differ from measuring the whole string at once.
                Measure = Measure + (int)graphics.MeasureString(charArray[i].ToString(), GlobalDrawingObjects.defaultFont).Width;
                if (Measure > width)
                {
                    // With every character measuring 6 pixels and a width of 50, the ninth
                    // character brings Measure to 54. Result then holds 9 characters, and the
                    // first 5 are returned plus "...". An overflow within the first four
                    // characters yields just "...".
                    if (Result.Length > 4)
                    {
                        return Result.Substring(0, Result.Length - 4) + "...";
                    }
                    else
                    {
                        return "...";
                    }
                }
            }

            // Text that fits, including an empty string, comes back unchanged.
            return Result;
        }

        public override void RefreshMedia()
        {
            // The image is fetched again by the quest's image id and redrawn only when
            // ImageManager reports the shown bitmap as still downloading; otherwise it is left as
            // is.
            if (Picture.Image != null && ImageManager.GetInstance().IsDownloadingBitmap((System.Drawing.Bitmap)Picture.Image))
            {
                Picture.Image = ImageManager.GetInstance().GetImage(Quest.GetImageId());
                Picture.Invalidate();
            }
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
            this.Name = "MissionDetailPopup";
            this.ResumeLayout(false);

        }

        #endregion

        public override void ProcessKeyEvent(KeyEventArgs e)
        {
            // Keys go straight to the description box; the popup itself handles none.
            QuestText.ProcessKeyEvent(e);
        }

    }
}
