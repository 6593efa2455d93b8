/*
 * Lets the player drop a waymark: a note typed into a text box and an optional camera photo,
 * uploaded through the mission object. The constructor builds the text box, the preview and four
 * image buttons, lays them out for 240x320 or 480x640, and can open the camera at once. Sending
 * disables the inputs and shows a wait cursor until the asynchronous result arrives. Success
 * closes the popup and confirms the upload; failure re-enables the inputs and shows an error. The
 * photo file is deleted before each new capture and on close, and the note box is lifted above the
 * soft input panel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.WindowsMobile.Forms;
using SeldeTor;
using GPSMission;

namespace GPSMissionWM5PPC
{
    public sealed class WayMarking : PopupControl
    {
        private System.ComponentModel.IContainer components;
        private System.Drawing.Bitmap Background = null;
        private System.Drawing.Bitmap Header = null;
        private System.Drawing.Bitmap Seperator = null;
        /// <summary>
        /// Placeholder shown in the note box. It is cleared on first focus, and if it is still
        /// present at send time, an empty message is sent instead.
        /// </summary>
        private string defaultText = "Drop a virtual position marker here, including photo and text!";

        private TextBox WayMarkMessage = null;
        private PictureBox WayMarkPicture = null;

        private PBButton CameraButton = null;
        private PBButton SendButton = null;
        private PBButton KeyboardButton = null;
        private PBButton BackButton = null;
        /// <summary>
        /// True while a capture or upload is pending. The focus handlers, SendDone and
        /// ShowStatusMessage read it to switch the cursor.
        /// </summary>
        private bool Waiting = false;
        /// <summary>
        /// Path of the captured photo; an empty string means no photo, and that empty value is what
        /// SendWayMark receives.
        /// </summary>
        private string PictureFileName = "";
        private GPSMission.GPSMission GPSMissionObj = null;
        private Resolution resolution;

        /// <summary>
        /// Used with BeginInvoke so the completion steps run on the UI thread.
        /// </summary>
        private delegate void SendDoneDelegate();
        private delegate void ShowStatusMessageDelegate(Status status);

        #region Windows Form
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
            // WayMarking
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.Name = "WayMarking";
            this.ResumeLayout(false);
        }
        #endregion
        public WayMarking(GPSMission.GPSMission gpsMission, bool openCamNow, Resolution res)
        {
            this.GPSMissionObj = gpsMission;
            this.Waiting = false;
            resolution = res;

            InitializeComponent();
            this.SuspendLayout();
            this.BackColor = GlobalDrawingObjects.BackgroundColor;
            this.WayMarkMessage = new TextBox();
            this.WayMarkMessage.Multiline = true;
            this.WayMarkMessage.ScrollBars = ScrollBars.Vertical;
            this.WayMarkMessage.Text = defaultText;
            this.WayMarkMessage.Font = GlobalDrawingObjects.defaultFont;
            // The handler removes itself on first focus, so only the placeholder is ever cleared,
            // never text the player typed.
            this.WayMarkMessage.GotFocus += new System.EventHandler(WayMarkMessage_GotFocus);
            this.Controls.Add(this.WayMarkMessage);
            this.WayMarkPicture = new PictureBox();
            this.WayMarkPicture.SizeMode = PictureBoxSizeMode.StretchImage;
            this.Controls.Add(this.WayMarkPicture);
            this.CameraButton = new PBButton();
            this.CameraButton.Click += new EventHandler(CameraButton_Click);
            this.Controls.Add(CameraButton);
            this.SendButton = new PBButton();
            this.SendButton.Click += new EventHandler(SendButton_Click);
            this.Controls.Add(this.SendButton);
            this.BackButton = new PBButton();
            this.BackButton.Click += new EventHandler(this.BackButton_Click);
            this.Controls.Add(this.BackButton);
            this.KeyboardButton = new PBButton();
            this.KeyboardButton.Click += new System.EventHandler(this.KeyboardButton_Click);
            this.Controls.Add(this.KeyboardButton);
            // Layout needs every button and the text box to exist, because the Layout_ overrides
            // set their images, positions and sizes.
            this.Layout(res);
            this.ResumeLayout();
            
            // When the camera opens here, the constructor returns only after the capture has
            // finished.
            if (openCamNow)
            {
                this.CameraButton_Click(null, null);
            }
        }
        private void WayMarkMessage_GotFocus(object sender, EventArgs e)
        {
            this.WayMarkMessage.GotFocus -= new EventHandler(WayMarkMessage_GotFocus);
            this.WayMarkMessage.Text = "";
        }
        private void BackButton_Click(object sender, EventArgs e)
        {
            // Cancel goes through SendDone, so it also deletes any captured photo and closes the
            // popup.
            this.SendDone();
        }
        private void DeletePicture()
        {
            // Does nothing when no photo is held. Afterwards PictureFileName is empty again, so a
            // second call also does nothing.
            if (PictureFileName != null && !PictureFileName.Equals(""))
            {
                // The preview bitmap keeps its file open, so it is let go first.
                if (WayMarkPicture.Image != null)
                {
                    WayMarkPicture.Image.Dispose();
                    WayMarkPicture.Image = null;
                }
                System.IO.File.Delete(PictureFileName);
                this.PictureFileName = "";
            }
        }
        protected override void Layout_240x320()
        {
            this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.background_blue.png");
            this.Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.waymarking_header.png");
            this.Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.seperator.png");
            // The three bottom buttons share one row at y 275: back from x 4 with width 77, camera
            // from 82 with width 76, and send from 159 with width 77. This leaves 1 px gaps and
            // ends at 236, the right edge of the keyboard button (4 + 232).
            this.LayoutTextbox_240x320();
            
            this.WayMarkPicture.Location = new Point(49,78);
            this.WayMarkPicture.Size = new Size(142,107);
            this.KeyboardButton.Location = new System.Drawing.Point(4, 253);
            this.KeyboardButton.Size = new System.Drawing.Size(232, 21);
            this.KeyboardButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.keyboard_button_240x320.png");
            this.KeyboardButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.keyboard_button_pressed_240x320.png");
            this.BackButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.cancel_button_240x320.png");
            this.BackButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.cancel_button_pressed_240x320.png");
            this.BackButton.Location = new System.Drawing.Point(4, 275);
            this.BackButton.Size = new System.Drawing.Size(77, 21);
            this.CameraButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.camera_button_240x320.png");
            this.CameraButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.camera_button_pressed_240x320.png");
            this.CameraButton.Location = new System.Drawing.Point(82, 275);
            this.CameraButton.Size = new System.Drawing.Size(76, 21);
            this.SendButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.drop_button_240x320.png");
            this.SendButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.drop_button_pressed_240x320.png");
            this.SendButton.Location = new System.Drawing.Point(159, 275);
            this.SendButton.Size = new System.Drawing.Size(77, 21);
        }
        /// <summary>
        /// Default place of the note box. The paint methods call this again to put the box back
        /// after MoveControl has lifted it.
        /// </summary>
        protected void LayoutTextbox_240x320()
        {
            this.WayMarkMessage.Location = new System.Drawing.Point(23, 195);
            this.WayMarkMessage.Size = new System.Drawing.Size(193, 40);
        }
        /// <summary>
        /// The row uses the same pattern at double scale, at y 553: back spans 7 + 154 = 161,
        /// camera starts at 163, and send runs from 319 to 473, matching the keyboard button's 7 +
        /// 466.
        /// </summary>
        protected override void Layout_480x640()
        {
            this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.background_blue.png");
            this.Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.waymarking_header.png");
            this.Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.seperator.png");
            this.WayMarkPicture.Location = new Point(98, 154);
            this.WayMarkPicture.Size = new Size(284, 213);
            this.LayoutTextbox_480x640();
            this.KeyboardButton.Location = new System.Drawing.Point(7, 511);
            this.KeyboardButton.Size = new System.Drawing.Size(466, 40);
            this.KeyboardButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.keyboard_button_480x640.png");
            this.KeyboardButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.keyboard_button_pressed_480x640.png");
            this.BackButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.cancel_button_480x640.png");
            this.BackButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.cancel_button_pressed_480x640.png");
            this.BackButton.Location = new System.Drawing.Point(7, 553);
            this.BackButton.Size = new System.Drawing.Size(154, 40);
            this.CameraButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.camera_button_480x640.png");
            this.CameraButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.camera_button_pressed_480x640.png");
            this.CameraButton.Location = new System.Drawing.Point(163, 553);
            this.CameraButton.Size = new System.Drawing.Size(154, 40);
            this.SendButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.drop_button_480x640.png");
            this.SendButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.drop_button_pressed_480x640.png");
            this.SendButton.Location = new System.Drawing.Point(319, 553);
            this.SendButton.Size = new System.Drawing.Size(154, 40);
        }
        private void LayoutTextbox_480x640()
        {
            this.WayMarkMessage.Location = new System.Drawing.Point(26, 387);
            this.WayMarkMessage.Size = new System.Drawing.Size(419, 80);
        }
        /// <summary>
        /// Shows the soft input panel when one is available, then lifts the note box above it so
        /// the box stays visible.
        /// </summary>
        private void KeyboardButton_Click(object sender, System.EventArgs e)
        {
            if (SIP.SipStatus() != SIP.SIP_STATUS_UNAVAILABLE)
            {
                SIP.SipShowIM(SIP.SIPF_ON);
            }
            MoveControl(this.WayMarkMessage);
        }
        private void SendButton_Click(object sender, EventArgs e)
        {
            // Yes, which is the default button, shares the waymark with others; only an explicit
            // No keeps it private.
            DialogResult result = MessageBox.Show("Do you want to show this waymark to the GPS Mission Community?", "Drop Waymark",
                                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
            bool showToOthers = true;
            if (result == DialogResult.No)
            {
                showToOthers = false;
            }

            // The inputs stay disabled until the callback arrives and SendDone or
            // ShowStatusMessage enables them again. The keyboard button is left enabled.
            this.SendButton.Enabled = false;
            this.CameraButton.Enabled = false;
            this.WayMarkMessage.Enabled = false;
            this.BackButton.Enabled = false;
            this.Waiting = true;
            Cursor.Current = Cursors.WaitCursor;
            string MessageText = this.WayMarkMessage.Text;
            // An untouched placeholder counts as no message and is replaced by an empty string.
            if (MessageText.Equals(defaultText))
            {
                MessageText = "";
            }
            // The call returns before the result is known; DropWayMarkDone receives the Status
            // later, possibly on another thread.
            this.GPSMissionObj.SendWayMark(MessageText, PictureFileName, showToOthers, new GPSMission.GPSMission.WayMarkDropedDelegate(this.DropWayMarkDone));
        }
        /// <summary>
        /// Callback invoked with the send result. Off the UI thread it is queued onto it first,
        /// so the popup is built there and the queued close runs after it.
        /// </summary>
        private void DropWayMarkDone(Status status)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new ShowStatusMessageDelegate(this.DropWayMarkDone), new object[] { status });
                return;
            }
            // Parent is cast to MainForm here and in the close and error paths, so this popup must
            // be hosted directly by a MainForm.
            if (status.Type == StatusType.OK)
            {
                this.BeginInvoke(new SendDoneDelegate(this.SendDone));
                OKPopup popup = new OKPopup("Waymark uploaded", "Visit the online mission designer to see your waymarks.", ((MainForm)this.Parent).DefaultResolution);
                ((MainForm)this.Parent).ShowScreenAsPopup(popup, false);
            }
            else
            {
                // On failure the popup stays open and the error is shown through a queued
                // ShowStatusMessage call.
                this.BeginInvoke(new ShowStatusMessageDelegate(this.ShowStatusMessage), new object[] { status });
            }
        }
        /// <summary>
        /// Used both for cancel and for a successful upload. It restores the controls and cursor,
        /// deletes the photo file, tells the MainForm the waymark popup is left, and closes.
        /// </summary>
        private void SendDone()
        {
            this.SendButton.Enabled = true;
            this.CameraButton.Enabled = true;
            this.WayMarkMessage.Enabled = true;
            this.BackButton.Enabled = true;
            if (Waiting)
            {
                Cursor.Current = Cursors.Default;
                this.Waiting = false;
            }
            DeletePicture();
            ((MainForm)this.Parent).LeaveWayMarkPopup();
            this.OnClose();
        }
        /// <summary>
        /// Unlike SendDone, this keeps the photo and the typed note so the player can send again.
        /// The dialog text is the status type, a colon, then its message.
        /// </summary>
        private void ShowStatusMessage(Status status)
        {
            this.SendButton.Enabled = true;
            this.CameraButton.Enabled = true;
            this.WayMarkMessage.Enabled = true;
            this.BackButton.Enabled = true;
            if (Waiting)
            {
                this.Waiting = false;
                Cursor.Current = Cursors.Default;
            }
            ((MainForm)this.Parent).DoErrorDialog(status.Type.ToString() + ": " + status.Message, false);
        }
        /// <summary>
        /// Starts a capture exactly as a press on the camera button does.
        /// </summary>
        public void OpenCam()
        { 
            this.CameraButton_Click(null,null);
        }
        private void CameraButton_Click(object sender, System.EventArgs e)
        {
            // The wait cursor shows before the dialog opens and is reset in the finally block even
            // if capture throws.
            this.Waiting = true;
            Cursor.Current = Cursors.WaitCursor;
            Cursor.Show();
            // delete last picture taken
            DeletePicture();
            // A forced collection with pending finalizers run releases memory held by objects no
            // longer referenced, before the capture dialog starts.
            System.GC.Collect();
            System.GC.WaitForPendingFinalizers();
            CameraCaptureDialog dlg = null;
            try
            {
                dlg = new CameraCaptureDialog();
                dlg.Owner = null;
                dlg.Mode = CameraCaptureMode.Still;
                // Requests a still photo at 640x480 and normal quality. The dialog reports the
                // saved file's path in FileName, and an empty FileName leaves PictureFileName at
                // the empty value DeletePicture set.
                dlg.Resolution = new System.Drawing.Size(640, 480);
                dlg.StillQuality = CameraCaptureStillQuality.Normal;
                dlg.Title = "GPS Mission WayMark Capture";
                dlg.ShowDialog();
                if (dlg.FileName != "")
                {
                    PictureFileName = dlg.FileName;
                }
            }
            catch (System.Exception ex)
            {
                System.GC.Collect();
                System.GC.WaitForPendingFinalizers();
                // Any exception from the capture dialog falls back to the Camera class, whose
                // returned path replaces PictureFileName.
                Camera cam = new Camera();
                PictureFileName = cam.OpenBuildInCamera();
            }
            finally
            {
                this.Waiting = false;
                Cursor.Current = Cursors.Default;
            }
            // A new preview is loaded only when a path is set, and the old image is disposed
            // first.
            if (!PictureFileName.Equals(""))
            {
                if (WayMarkPicture.Image != null)
                {
                    WayMarkPicture.Image.Dispose();
                    WayMarkPicture.Image = null;
                }
                WayMarkPicture.Image = new Bitmap(PictureFileName);
                WayMarkPicture.Invalidate();
            }
            // The dialog is disposed only after the preview has loaded; it is still null here only
            // if its constructor threw.
            if (dlg != null)
            {
                dlg.Dispose();
                dlg = null;
            }
        }
        protected override void OnLostFocus(EventArgs e)
        {
            // While waiting, the cursor returns to normal when the popup loses focus, and
            // OnGotFocus sets the wait cursor again, so the wait state survives another window
            // coming to the front.
            if (Waiting)
            {
                Cursor.Current = Cursors.Default;
            }
            base.OnLostFocus(e);
        }
        protected override void OnGotFocus(EventArgs e)
        {
            if (Waiting)
            {
                Cursor.Current = Cursors.WaitCursor;
            }
            base.OnGotFocus(e);
        }
        /// <summary>
        /// Left empty so no default background fill runs; the backdrop comes entirely from the
        /// bitmaps and fills drawn in OnPaint.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
        }
        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            // Only the two known resolutions paint; any other value leaves the popup unpainted.
            if (resolution == Resolution.WIDTH_480_HEIGHT_640)
            { Paint_480x640(e); }
            else if (resolution == Resolution.WIDTH_240_HEIGHT_320)
            { Paint_240x320(e); }
        }
        private void FocusTextBox()
        {
            // Sets capture and focus only when the note box does not already have focus.
            if (!this.WayMarkMessage.Focused)
            {
                this.WayMarkMessage.Capture = true;
                this.WayMarkMessage.Focus();
            }
        }
        private void Paint_240x320(PaintEventArgs e)
        {
           // While the input panel is off, the note box returns to its default place, undoing
           // MoveControl; while the panel is on, a lifted box stays lifted.
           SIP.SIP_INFO sipInfo = SIP.GetSipInfo();
            if ((sipInfo.fdwFlags & SIP.SIPF_ON) == 0)
            {
                LayoutTextbox_240x320();
            }
            if (this.Background != null)
            {
                // The background starts below the header at y 68. The grey band behind the buttons
                // is then filled from y 249, with the separator drawn along its top edge.
                e.Graphics.DrawImage(this.Background, 0, 68);
            }
            if (this.Header != null)
            {
                e.Graphics.DrawImage(this.Header, 0, 0);
            }
            e.Graphics.FillRectangle(GlobalDrawingObjects.darkGreyBrush, new System.Drawing.Rectangle(3, 249, 474, 53));
            if (this.Seperator != null)
            {
                e.Graphics.DrawImage(this.Seperator, 0, 249);
            }
        }
        private void Paint_480x640(PaintEventArgs e)
        {
            // Same steps as the 240x320 paint, with the background at y 134, the grey band from
            // 509 and the separator at 504.
            SIP.SIP_INFO sipInfo = SIP.GetSipInfo();
            if ((sipInfo.fdwFlags & SIP.SIPF_ON) == 0)
            {
                LayoutTextbox_480x640();
            }
            if (this.Background != null)
            {
                e.Graphics.DrawImage(this.Background, 0, 134);
            }
            if (this.Header != null)
            {
                e.Graphics.DrawImage(this.Header, 0, 0);
            }
            e.Graphics.FillRectangle(GlobalDrawingObjects.darkGreyBrush, new System.Drawing.Rectangle(5, 509, 470, 86));
            if (this.Seperator != null)
            {
                e.Graphics.DrawImage(this.Seperator, 0, 504);
            }
        }
        public override void RefreshMedia()
        {
        }
        
        /// <summary>
        /// Lifts a control so its bottom edge meets the top of the input panel, only when it
        /// overlaps. On 240x320, for example, the note box spans y 195 to 235, and with a panel top
        /// at 214 it moves to y 214 - 40 = 174. A control already above the panel is left where it
        /// is.
        /// </summary>
        private void MoveControl(Control ctrl)
        {
            SIP.SIP_INFO sipInfo = SIP.GetSipInfo();

            System.Drawing.Point p = ctrl.Location;
            if ((p.Y + ctrl.Size.Height) > sipInfo.rcSipRect.Top)
            {
                ctrl.Location = new Point(ctrl.Location.X, sipInfo.rcSipRect.Top - ctrl.Size.Height);
            }
            // The repaint keeps the new position only while the panel stays on, because the paint
            // methods reset the box when it is off.
            this.Invalidate();
        }
    }
}
