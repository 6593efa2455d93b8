/*
 * Shows a full-screen startup bitmap while the mission object starts up, and writes the player's
 * login into that bitmap once a startup progress event carries one. The constructor subscribes to
 * the startup, GPS status and server status events before the layout loads the bitmap. ClosePopup
 * removes those same handlers and then closes, ending the popup's link to the mission object.
 */
using System.Drawing;
using SeldeTor;
using GPSMission;

namespace GPSMissionWM5PPC
{
    public sealed class StartupPopup : PopupControl
    {
        private GPSMission.GPSMission GPSMissionObj = null;
        /// <summary>
        /// Loaded by the Layout_ method for the resolution. StartupProgress also draws onto it, so
        /// it holds any text shown later.
        /// </summary>
        private Bitmap Background = null;

        // Required designer variable.
        private System.ComponentModel.IContainer components = null;

        public StartupPopup(GPSMission.GPSMission gpsMission, Resolution resolution)
        {
            GPSMissionObj = gpsMission;
            // Each of these three subscriptions is removed again in ClosePopup.
            GPSMissionObj.StartupProgress += new StartupProgressHandler(StartupProgress);
            GPSMissionObj.GPSStatusUpdate += new StatusUpdateEventHandler(CheckGPSMissionStatus);
            GPSMissionObj.ServerStatusUpdate += new StatusUpdateEventHandler(CheckGPSMissionStatus);
            InitializeComponent();
            this.SuspendLayout();
            this.Layout(resolution);
            this.ResumeLayout();
        }

        private void StartupProgress(StartupEventArgs args)
        {
            if (!args.LoginMissing)
            {
                // The text is drawn into the Background bitmap rather than onto the screen, so
                // OnPaint shows it at (10, 200) on every later repaint. Invalidate followed by
                // Refresh forces that repaint at once.
                Graphics graphics = Graphics.FromImage(Background);
                graphics.DrawString("You are playing as: " + args.Login,
                    GlobalDrawingObjects.fontSmall, GlobalDrawingObjects.whiteBrush, 10.0f, 200.0f);
                this.Invalidate();
                this.Refresh();
            }            
        }

        private void CheckGPSMissionStatus(StatusUpdateEventArgs args)
        {
            if (GPSMissionObj.ServerStatus.Type == StatusType.OK)
            {
            }
        }

        public void ClosePopup()
        {
            // Removing with a new delegate works because delegates compare equal by target and
            // method, so these lines undo the constructor's subscriptions.
            GPSMissionObj.GPSStatusUpdate -= new StatusUpdateEventHandler(CheckGPSMissionStatus);
            GPSMissionObj.ServerStatusUpdate -= new StatusUpdateEventHandler(CheckGPSMissionStatus);
            GPSMissionObj.StartupProgress -= new StartupProgressHandler(StartupProgress);       
            this.OnClose();
        }

        protected override void Layout_240x320()
        {
            this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.startup_back_240x320.png");
        }

        protected override void Layout_480x640()
        {
            this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.startup_back_480x640.png");
        }

        public override void RefreshMedia()
        {
        }
        
        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            if (this.Background != null)
            {
                 // Only the bitmap is drawn, at the origin, so the login text appears only because
                 // it was written into the bitmap.
                 e.Graphics.DrawImage(this.Background, 0, 0);
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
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
    }
}
