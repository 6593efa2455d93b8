/*
 * Shows a paged news screen and holds back the start button until GPS allows play. The constructor
 * copies the model's messages into an ArrayList, builds the arrow buttons, picture, title and text
 * controls, lays them out, subscribes to GPS position updates and shows the first message through
 * SwitchNews. SwitchNews is the one place that clamps the page index and brings title, text, image
 * and arrow visibility into line; arrow clicks and Left/Right keys only call it with the index one
 * step away. ActivateGameButton puts the start button into the control tree and sets GPSFound,
 * which makes the paint methods stop drawing the waiting legend. Clicking the start button
 * unsubscribes from GPS and closes the popup.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using ZalleRex;
using AWEClientLibrary.WorldModel;
using AlvaLin;
using SeldeTor;

namespace GPSMissionWM5PPC
{
    public class NewsPopup : PopupControl
    {
        /// <summary>
        /// Matches ActivateGameButton's signature so the GPS callback can pass it through
        /// Control.Invoke.
        /// </summary>
        private delegate void ActivateGameButtonDelegate();
        private System.ComponentModel.IContainer components = null;
        
        
        /// <summary>
        /// Header, HeaderNews, Background, Legend and LegendArrow stay null until a Layout_
        /// override loads them for the active resolution, and the matching Paint_ method draws
        /// them.
        /// </summary>
        private Bitmap Header;
        private Bitmap HeaderNews;
        private Bitmap Background;
        /// <summary>
        /// Besides its own drawing, Legend decides whether the gray divider line between picture
        /// and text is drawn.
        /// </summary>
        private Bitmap Legend;
        private Bitmap LegendArrow;

        /// <summary>
        /// Picks the Paint_ method OnPaint uses; any value other than the two handled sizes paints
        /// nothing.
        /// </summary>
        private Resolution resolution;
        
        private NewsModel news;
        /// <summary>
        /// Snapshot of news.NewsList taken in the constructor so pages can be reached by index;
        /// messages added to the model later are not shown.
        /// </summary>
        private ArrayList newsMessages;
        
        private PBButton LeftButton;
        private PBButton RightButton;
        private CustomTextbox NewsText;
        private PictureBox NewsImage;
        /// <summary>
        /// Created in the constructor but placed in Controls only by ActivateGameButton, so it
        /// cannot be clicked until a valid position, a GPS update or the cheating flag allows it.
        /// </summary>
        private PBButton StartGameButton;
        private System.Windows.Forms.Label Title;

        /// <summary>
        /// Index of the message on screen; only SwitchNews writes it, and it stays within
        /// 0..Count-1 whenever any messages exist.
        /// </summary>
        private int currentIndex;

        private GPSMission.GPSMission gpsMissionObj;

        /// <summary>
        /// Set by ActivateGameButton and never cleared; while false, both Paint_ methods draw the
        /// GPS waiting legend.
        /// </summary>
        private bool GPSFound = false;
        
        /// <summary>
        /// Makes OnPaint play the news sound on the first paint only, not on every repaint.
        /// </summary>
        private bool soundPlayed = false;
	
        #region dispose
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if( disposing )
            {	
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }
        #endregion
		
        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
        }
        #endregion
        
        public NewsPopup(NewsModel news, GPSMission.GPSMission gpsmission,Resolution res)
        {
            this.news = news;
            this.gpsMissionObj = gpsmission;
            this.resolution = res;

            // Filled before SwitchNews(0) runs, because SwitchNews reads it.
            newsMessages = new ArrayList();

            foreach (MessageModel msg in news.NewsList)
            {
                newsMessages.Add(msg);
            }

            InitializeComponent();
            // Layout is suspended while controls are added and positioned, and resumed once the
            // first page is shown.
            SuspendLayout();

            LeftButton = new PBButton();
            LeftButton.Click += new EventHandler(LeftButton_Click);
            Controls.Add(LeftButton);

            RightButton = new PBButton();
            RightButton.Click += new EventHandler(RightButton_Click);
            Controls.Add(RightButton);

            // Deliberately not added to Controls here; ActivateGameButton adds it.
            StartGameButton = new PBButton();
            StartGameButton.Click += new EventHandler(StartGameButton_Click);
            
            NewsImage = new PictureBox();
            // StretchImage scales every news picture to the box: 105x79 on 240x320 and 212x159 on
            // 480x640.
            NewsImage.SizeMode = PictureBoxSizeMode.StretchImage;
            Controls.Add(NewsImage);

            NewsText = new CustomTextbox(resolution);
            NewsText.Text = "";
            NewsText.ForeColor = GlobalDrawingObjects.TextColor;
            NewsText.BackColor = GlobalDrawingObjects.BackgroundColor;
            NewsText.Font = GlobalDrawingObjects.defaultFont;
            Controls.Add(NewsText);

            Title = new System.Windows.Forms.Label();
            Title.Text = "";
            Title.ForeColor = GlobalDrawingObjects.TextColor;
            Title.BackColor = GlobalDrawingObjects.BackgroundColor;
            Title.Font = GlobalDrawingObjects.defaultFont;
            Controls.Add(Title);

            // Runs after every control exists, because the Layout_ overrides assign their images
            // and bounds.
            Layout(res);

            // Subscribed before the validity check, so a later update still enables the button
            // when no valid position exists yet; StartGameButton_Click removes this handler.
            this.gpsMissionObj.GPSPositionUpdate += new GPSPositionUpdateHandler(gpsMissionObj_GPSPositionUpdate);
            // The button is enabled at once when the current position is valid, or when the
            // cheating config value equals Boolean.TrueString ("True"); otherwise it waits for the
            // first position update.
            if ((gpsMissionObj.CurrentPosition != null && gpsMissionObj.CurrentPosition.IsValid()) 
                || Config.GetInstance().GetConfig(Config.KEY_CHEATING).Equals(System.Boolean.TrueString))
            {
                ActivateGameButton();
            }

            // Shows the first message and sets arrow visibility; with an empty list it returns at
            // once, and title and text stay empty.
            SwitchNews(0);
            ResumeLayout();
        }

        void gpsMissionObj_GPSPositionUpdate(GPSHelperEventArgs currentGPSData)
        {
            // Control.Invoke runs ActivateGameButton synchronously on the thread that owns this
            // control, which is where controls must be changed. Any update enables the button; the
            // event data is not inspected.
            this.Invoke(new ActivateGameButtonDelegate(ActivateGameButton));
        }

        void ActivateGameButton()
        {
            // The Contains check lets this run on every GPS update while adding the button only
            // once.
            if (!Controls.Contains(StartGameButton))
            {
                Controls.Add(StartGameButton);
            }
            GPSFound = true;
        }
        /// <summary>
        /// Clamps the requested index and refreshes the whole page. With 3 messages, index 3
        /// becomes 2 (Left shown, Right hidden) and -1 becomes 0 (Left hidden, Right shown); with a
        /// single message both arrows are hidden.
        /// </summary>
        private void SwitchNews(int index)
        {
            // With an empty list, the page and currentIndex are left unchanged.
            if (newsMessages.Count == 0)
            {
                return;
            }

            if (index >= newsMessages.Count)
            {
                index = newsMessages.Count - 1;
            }
            else if (index < 0)
            {
                index = 0;
            };

            if (index > 0)
            {
                LeftButton.Visible = true;
            }
            else
            {
                LeftButton.Visible = false;
            };

            if (index < newsMessages.Count - 1)
            {
                RightButton.Visible = true;
            }
            else
            {
                RightButton.Visible = false;
            };

            currentIndex = index;
            // Title, text and image all come from the same message; the image is fetched from
            // ImageManager by the message's image id and may later be replaced by RefreshMedia.
            Title.Text = ((MessageModel)newsMessages[currentIndex]).MessageTitle;
            NewsText.Text = ((MessageModel)newsMessages[currentIndex]).MessageText;
            NewsImage.Image = ImageManager.GetInstance().GetImage(((MessageModel)newsMessages[currentIndex]).GetImageId());
            // Invalidate makes the picture box repaint with the new image.
            NewsImage.Invalidate();
        }

        void StartGameButton_Click(object sender, EventArgs e)
        {
            // Removing a new delegate built from the same instance and method detaches the handler
            // added in the constructor, so later GPS updates no longer Invoke onto this popup.
            this.gpsMissionObj.GPSPositionUpdate -= new GPSPositionUpdateHandler(gpsMissionObj_GPSPositionUpdate);
            OnClose();
        }

        void RightButton_Click(object sender, EventArgs e)
        {
            // No bounds check is needed here; SwitchNews clamps, so pressing again on the last
            // page stays on it.
            SwitchNews(currentIndex + 1);
        }

        void LeftButton_Click(object sender, EventArgs e)
        {
            SwitchNews(currentIndex - 1);
        }

        public override void RefreshMedia()
        {
            // With no image shown there is nothing to refresh; this also covers an empty message
            // list, where SwitchNews never set an image.
            if (NewsImage.Image != null)
            {
                // Only a bitmap that ImageManager reports as still downloading is fetched again,
                // by the image id of the message now on screen.
                if (ImageManager.GetInstance().IsDownloadingBitmap((Bitmap)NewsImage.Image))
                {
                    NewsImage.Image = ImageManager.GetInstance().GetImage(((MessageModel)newsMessages[currentIndex]).GetImageId());
                    NewsImage.Invalidate();
                }
            }
        }

        override protected void Layout_240x320()
        {

            // Header, HeaderNews and Background are painted in OnPaint, not hosted as controls.
            Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.nav_back_240x320.png");
            HeaderNews = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.news_header.png");
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.screen_back_240x320.png");
            Legend = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.legend_back.png");
            LegendArrow = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.legend_arrow.png");

            LeftButton.DefaultImage =ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.news_left_button.png");
            LeftButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.news_left_button_pressed.png");
            // The arrows sit on the row at y 34; RightButton mirrors LeftButton at x 215, so its
            // 19-pixel width ends at 234.
            LeftButton.Location = new System.Drawing.Point(5, 34);
            LeftButton.Size = new System.Drawing.Size(19, 19);

            RightButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.news_right_button.png");
            RightButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.news_right_button_pressed.png");
            RightButton.Location = new System.Drawing.Point(215, 34);
            RightButton.Size = new System.Drawing.Size(19, 19);

            StartGameButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.start_playing_button.png");
            StartGameButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.start_playing_button_pressed.png");
            // Covers y 252 to 297, the same area the GPS legend is painted into until the button
            // appears.
            StartGameButton.Location = new System.Drawing.Point(3, 252);
            StartGameButton.Size = new System.Drawing.Size(234, 45);

            NewsText.Location = new System.Drawing.Point(4, 168);
            NewsText.Size = new System.Drawing.Size(232, 82);
            NewsImage.Location = new System.Drawing.Point(68, 78);
            NewsImage.Size = new System.Drawing.Size(105, 79);

            Title.Location = new System.Drawing.Point(23, 59);
            Title.Size = new System.Drawing.Size(234, 19);
        }

        override protected void Layout_480x640()
        {
            Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.nav_back_480x640.png");
            HeaderNews = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.news_header.png");
            Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.screen_back_480x640.png");
            Legend = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.legend_back.png");
            LegendArrow = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.legend_arrow.png");

            LeftButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.news_left_button.png");
            LeftButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.news_left_button_pressed.png");
            LeftButton.Location = new System.Drawing.Point(12, 68);
            LeftButton.Size = new System.Drawing.Size(38, 38);

            RightButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.news_right_button.png");
            RightButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.news_right_button_pressed.png");
            RightButton.Location = new System.Drawing.Point(433, 68);
            RightButton.Size = new System.Drawing.Size(38, 38);

            StartGameButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.start_playing_button.png");
            StartGameButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.start_playing_button_pressed.png");
            StartGameButton.Location = new System.Drawing.Point(5, 505);
            StartGameButton.Size = new System.Drawing.Size(470, 91);

            NewsText.Location = new System.Drawing.Point(6, 336);
            NewsText.Size = new System.Drawing.Size(468, 168);
            NewsImage.Location = new System.Drawing.Point(135, 155);
            NewsImage.Size = new System.Drawing.Size(212, 159);

            Title.Location = new System.Drawing.Point(46, 118);
            Title.Size = new System.Drawing.Size(388, 38);

        }

        /// <summary>
        /// Left empty so the default background erase is skipped; OnPaint draws the header and
        /// background bitmaps instead.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
        }

        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            // The sound comes before the resolution check, so it plays on the first paint even for
            // an unhandled resolution.
            if (!soundPlayed)
            {
                ZalleRex.SoundManager.GetInstance().PlaySound("news.mp3");
                soundPlayed = true;
            }
            if (resolution == Resolution.WIDTH_480_HEIGHT_640)
            {
                Paint_480x640(e);
            }
            else if (resolution == Resolution.WIDTH_240_HEIGHT_320)
            {
                Paint_240x320(e);
            };
        }

        protected void Paint_240x320(System.Windows.Forms.PaintEventArgs e)
        {
            // Header at y 0, the news header at y 32, and the background from y 59, where the
            // title row starts.
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }
            if (HeaderNews != null)
            {
                e.Graphics.DrawImage(HeaderNews, 0, 32);
            }
            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 59);
            }

            if (Legend != null)
            {
                // A gray rule at y 162 separates the picture, which ends at 78+79=157, from the
                // text box, which starts at 168.
                Pen linePen = new Pen(Color.FromArgb(104,104,104));
                e.Graphics.DrawLine(linePen, 23,162, 216,162 );                
                linePen.Dispose();
            }

            // The legend is drawn at y 252, the start button's position, so the waiting hint fills
            // that area until GPSFound turns true.
            if (!GPSFound)
            {
                e.Graphics.DrawImage(Legend, 0, 252);
                if (LegendArrow != null)
                {
                    e.Graphics.DrawImage(LegendArrow, 33, 289);
                }
                e.Graphics.DrawString("Your Device is trying to locate you. Please wait.", GlobalDrawingObjects.fontSmall, GlobalDrawingObjects.blackBrush, 10, 259);
                e.Graphics.DrawString("This is the GPS Status Indicator", GlobalDrawingObjects.fontSmallBold, GlobalDrawingObjects.blackBrush, 35, 276);
            }
        }

        protected void Paint_480x640(System.Windows.Forms.PaintEventArgs e)
        {
            // The same arrangement at about double scale: the news header at y 65 and the
            // background from y 114.
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }
            if (HeaderNews != null)
            {
                e.Graphics.DrawImage(HeaderNews, 0, 65);
            }
            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 114);
            }

            if (Legend != null)
            {
                // The divider at y 322 lies between the picture (155+159=314) and the text box
                // starting at 336.
                Pen linePen = new Pen(Color.FromArgb(104,104,104));
                e.Graphics.DrawLine(linePen, 45,322,434,322 );                
                linePen.Dispose();
            }

            if (!GPSFound)
            {
                // Drawn at (5,505), the start button's position in Layout_480x640.
                e.Graphics.DrawImage(Legend, 5, 505);
                if (LegendArrow != null)
                {
                    e.Graphics.DrawImage(LegendArrow, 66, 579);
                }
                e.Graphics.DrawString("Your Device is trying to locate you. Please wait.", GlobalDrawingObjects.fontSmall, GlobalDrawingObjects.blackBrush, 20, 518);
                e.Graphics.DrawString("This is the GPS Status Indicator", GlobalDrawingObjects.fontSmallBold, GlobalDrawingObjects.blackBrush, 71, 552);
            }

        }

        public override void ProcessKeyEvent(System.Windows.Forms.KeyEventArgs e)
        {
            // Arrow keys page like the on-screen buttons; because SwitchNews clamps, this is
            // harmless even when the matching arrow is hidden.
            if (e.KeyCode == System.Windows.Forms.Keys.Right)
            {
                RightButton_Click(null, null);
            }
            else if (e.KeyCode == System.Windows.Forms.Keys.Left)
            {
                LeftButton_Click(null, null);
            }

            // Every key, arrows included, is also passed to the text box.
            NewsText.ProcessKeyEvent(e);
        }

    }	
}
