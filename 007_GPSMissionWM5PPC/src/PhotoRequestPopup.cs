/*
 * Shows a photo task's image and description in a popup, lets the user take a photo with the
 * device camera, and uploads that photo as a waymark. The constructor builds a picture box, a text
 * box and five image buttons, but adds only Back and Accept at first; the first successful capture
 * in OpenCamera swaps them for Cancel, Camera and Share. Share hands PictureFileName to
 * GPSMission.SendWayMark with DropWayMarkDone as the callback, which moves onto the UI thread and
 * then either closes the popup through SendDone or reports the error through ShowStatusMessage.
 * The Waiting flag and the wait cursor are shared by the camera, upload and close paths.
 */
using System;
using System.Windows.Forms;

using ZalleRex;

namespace GPSMissionWM5PPC
{
    /// <summary>
    /// Must be hosted directly in a MainForm: SendDone, DropWayMarkDone and ShowStatusMessage cast
    /// Parent to MainForm, so any other parent throws InvalidCastException at those points.
    /// </summary>
    public class PhotoRequestPopup : PopupControl
    {
        private System.ComponentModel.IContainer components;
        
        /// <summary>
        /// Set by the first OnPaint that draws at a supported resolution, so the task sound plays
        /// once per popup instance.
        /// </summary>
        private bool soundPlayed = false;

        /// <summary>
        /// These bitmaps are loaded by the Layout_ methods for the current resolution and drawn by
        /// the Paint_ methods, which skip any that are null.
        /// </summary>
        private System.Drawing.Bitmap Background;
        private System.Drawing.Bitmap Header;
        private System.Drawing.Bitmap BorderLeft;
        private System.Drawing.Bitmap BorderRight;
        private System.Drawing.Bitmap BorderTop;
        private System.Drawing.Bitmap BorderBottom;
        private System.Drawing.Bitmap ArrowLeft;
        private System.Drawing.Bitmap ArrowRight;


        /// <summary>
        /// Shows the task image from ImageManager until a photo is captured, then the captured
        /// file.
        /// </summary>
        private System.Windows.Forms.PictureBox Picture;
        private CustomTextbox MessageText;
        /// <summary>
        /// Back and Accept form the button row before a photo exists; Cancel, Camera and Share
        /// replace them on the same row afterwards.
        /// </summary>
        private PBButton BackButton;
        private PBButton AcceptButton;
        private PBButton ShareButton;
        private PBButton CancelButton;
        private PBButton CameraButton;

        /// <summary>
        /// Supplies the image id and description shown in the popup.
        /// </summary>
        AWEClientLibrary.WorldModel.WorldObject PhotoTask;
        GPSMission.GPSMission GPSMissionObj;
        /// <summary>
        /// True while the camera dialog or an upload is pending; ShareButton_Click ignores taps
        /// while it is set, and OpenCamera, SendDone and ShowStatusMessage clear it.
        /// </summary>
        bool Waiting = false;
        /// <summary>
        /// Makes the button swap in OpenCamera happen only on the first successful capture.
        /// </summary>
        bool pictureTaken = false;
        /// <summary>
        /// Disposing every button here covers the ones that are not in Controls at that moment:
        /// Share, Cancel and Camera before a photo, Back and Accept after it.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            if (this.CameraButton != null)
            {
                this.CameraButton.Dispose();
            }
            if (this.CancelButton != null)
            {
                this.CancelButton.Dispose();
            }
            if (this.ShareButton != null)
            {
                this.ShareButton.Dispose();
            }
            if (this.AcceptButton != null)
            {
                this.AcceptButton.Dispose();
            }
            if (this.BackButton != null)
            {
                this.BackButton.Dispose();
            }
            
            base.Dispose(disposing);
        }
        /// <summary>
        /// Stays empty until a capture returns a path; RefreshMedia tests it for emptiness so a
        /// downloaded task image never replaces a captured photo.
        /// </summary>
        private string PictureFileName = "";
       
        /// <summary>
        /// Creates the container that Dispose releases and sets DPI-based auto scaling.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            
        }

        /// <summary>
        /// Chooses between the two Paint_ routines in OnPaint.
        /// </summary>
        SeldeTor.Resolution resolution;

        /// <summary>
        /// PhotoTask must be set before the picture and text box are filled, and all five buttons
        /// must exist before Layout runs, because both Layout_ overrides set images and bounds on
        /// every button, including the three not yet added.
        /// </summary>
        public PhotoRequestPopup(GPSMission.GPSMission gpsmission, AWEClientLibrary.WorldModel.WorldObject phototask, SeldeTor.Resolution res)
        {
            
            PhotoTask = phototask;
            this.GPSMissionObj = gpsmission;
            this.resolution = res;

            InitializeComponent();
            this.SuspendLayout();
            this.Picture = new PictureBox();
            // If ImageManager returns a bitmap it still marks as downloading, RefreshMedia swaps
            // in the finished image later.
            Picture.Image = ImageManager.GetInstance().GetImage(PhotoTask.GetImageId());
            Picture.SizeMode = PictureBoxSizeMode.StretchImage;
            this.Controls.Add(Picture);

            this.MessageText = new CustomTextbox(resolution);
            MessageText.BackColor = SeldeTor.GlobalDrawingObjects.PopupBackgroundColor;
            MessageText.ForeColor = SeldeTor.GlobalDrawingObjects.PopupTextColor;
            MessageText.Text = PhotoTask.GetDescription();
            MessageText.Font = SeldeTor.GlobalDrawingObjects.defaultFont;
            this.Controls.Add(MessageText);

            this.BackButton = new PBButton();
            this.BackButton.Click += new EventHandler(BackButton_Click);
            this.Controls.Add(this.BackButton);

            this.AcceptButton = new PBButton();
            this.AcceptButton.Click += new EventHandler(AcceptButton_Click);
            this.Controls.Add(this.AcceptButton);

            // Share, Cancel and Camera get their handlers now but stay out of Controls until the
            // first photo is captured.
            this.ShareButton = new PBButton();
            this.ShareButton.Click += new EventHandler(ShareButton_Click);
      

            this.CancelButton = new PBButton();
            this.CancelButton.Click += new EventHandler(CancelButton_Click);
   
            this.CameraButton = new PBButton();
            this.CameraButton.Click += new EventHandler(CameraButton_Click);


            this.Layout(res);
            this.ResumeLayout();
        }

        /// <summary>
        /// Retakes the photo; pictureTaken is already true, so the button row stays as it is.
        /// </summary>
        void CameraButton_Click(object sender, EventArgs e)
        {
            this.OpenCamera();
        }

        /// <summary>
        /// Closes without uploading, the same as Back.
        /// </summary>
        void CancelButton_Click(object sender, EventArgs e)
        {
            SendDone();
        }

        void ShareButton_Click(object sender, EventArgs e)
        {
            // A second tap while the upload is pending sends nothing.
            if (Waiting)
            {
                return;
            }
            Waiting = true;
            Cursor.Current = Cursors.WaitCursor;
      
            // The upload reports back through DropWayMarkDone. Waiting stays true and the wait
            // cursor stays up until SendDone or ShowStatusMessage clears them.
            GPSMissionObj.SendWayMark("", this.PictureFileName, true, new GPSMission.GPSMission.WayMarkDropedDelegate(this.DropWayMarkDone));
            
        }
        /// <summary>
        /// Runs as the SendWayMark callback, possibly on a worker thread.
        /// </summary>
        void DropWayMarkDone(GPSMission.Status status)
        {
            
            
            // A callback from another thread is queued onto the control's thread first, so the
            // OKPopup is built there too and the queued close cannot run before it.
            if (this.InvokeRequired)
            {
                // ShowStatusMessageDelegate serves here only because its signature, void(Status),
                // matches this method.
                this.BeginInvoke(new ShowStatusMessageDelegate(DropWayMarkDone), new Object[] { status });
                return;
            }
            if (status.Type == GPSMission.StatusType.OK)
            {
                
                // SendDone is queued rather than called, so it runs after this method returns and
                // the OK popup below is already shown; Parent is still set when it is read on the
                // next line.
                this.BeginInvoke(new SendDoneDelegate(SendDone));
               OKPopup p = new OKPopup("Photo uploaded", "see your pictures at www.waymarkshare.example", ((MainForm)this.Parent).DefaultResolution);
               ((MainForm)this.Parent).ShowScreenAsPopup(p, false);
            }
            else
            {
                // On failure the popup stays open, so the user can tap Share again once Waiting is
                // cleared.
                this.BeginInvoke(new ShowStatusMessageDelegate(ShowStatusMessage), new Object[] { status });
            }

        }
        delegate void SendDoneDelegate();
        /// <summary>
        /// Shared close path for Back, Cancel and a successful upload: restores the cursor only if
        /// something was pending, tells MainForm to leave photo popup mode, then closes.
        /// </summary>
        void SendDone()
        {
            if (Waiting)
            {
                Cursor.Current = Cursors.Default;
                Waiting = false;
            }

            ((MainForm)this.Parent).LeavePhotoPopupMode();
            this.OnClose();
        }
        delegate void ShowStatusMessageDelegate(GPSMission.Status status);
        /// <summary>
        /// Clears Waiting so Share works again, then shows the status type name, a colon and a
        /// space, followed by the status message.
        /// </summary>
        void ShowStatusMessage(GPSMission.Status status)
        {
            if (Waiting)
            {
                Waiting = false;
                Cursor.Current = Cursors.Default;
            }
            ((MainForm)this.Parent).DoErrorDialog(status.Type.ToString() + ": " + status.Message, false);
            
        }
        /// <summary>
        /// Accept opens the camera for the first capture.
        /// </summary>
        void AcceptButton_Click(object sender, EventArgs e)
        {
            this.OpenCamera();
        }

        /// <summary>
        /// The forced collection and finalizer wait run before the camera dialog, and again before
        /// the fallback camera, so unreferenced objects such as replaced bitmaps are released
        /// first.
        /// </summary>
        public void OpenCamera()
        {
            Waiting = true;
            Cursor.Current = Cursors.WaitCursor;
            Cursor.Show();
            GC.Collect();
            GC.WaitForPendingFinalizers();
         
         
            // Declared outside the try so it can be disposed after the finally block; it stays
            // null if its constructor throws.
            Microsoft.WindowsMobile.Forms.CameraCaptureDialog cameraCaptureDialog = null;
            try
            {
                cameraCaptureDialog = new Microsoft.WindowsMobile.Forms.CameraCaptureDialog();
                cameraCaptureDialog.Owner = null;
                cameraCaptureDialog.Mode = Microsoft.WindowsMobile.Forms.CameraCaptureMode.Still;
                // Captures a single still at 640 x 480 in normal quality.
                cameraCaptureDialog.Resolution = new System.Drawing.Size(640, 480);
                cameraCaptureDialog.StillQuality = Microsoft.WindowsMobile.Forms.CameraCaptureStillQuality.Normal;
                cameraCaptureDialog.Title = "GPS Mission WayMark Capture";
                cameraCaptureDialog.ShowDialog();
                // An empty FileName leaves PictureFileName unchanged, so cancelling a retake keeps
                // the earlier photo.
                if (cameraCaptureDialog.FileName != "")
                {
                    this.PictureFileName = cameraCaptureDialog.FileName;
                }
            }
            catch (Exception e)
            {
                // Any exception from the dialog falls back to Camera.OpenBuildInCamera, whose
                // return value replaces PictureFileName unconditionally.
                GC.Collect();
                GC.WaitForPendingFinalizers();
                Camera cam = new Camera();             
                PictureFileName = cam.OpenBuildInCamera();
             
            }
            finally
            {
                // Runs whether the dialog or the fallback was used, so OpenCamera always clears
                // Waiting, even if the fallback throws.
                Waiting = false;
                Cursor.Current = Cursors.Default;
                
            }

            if (PictureFileName != "")
            {
                // The shown image, whether the task image or an earlier capture, is disposed
                // before the new file is loaded.
                if (Picture.Image != null)
                {
                    Picture.Image.Dispose();
                    Picture.Image = null;
                }
             
                Picture.Image = new System.Drawing.Bitmap(PictureFileName);
                Picture.Invalidate();

                
                // The new row sits where Back and Accept were: y 275 at 240 x 320 and y 553 at 480
                // x 640.
                if (pictureTaken == false)
                {
                    this.SuspendLayout();
                    this.Controls.Remove(AcceptButton);
                    this.Controls.Remove(BackButton);
                    
                    this.Controls.Add(CancelButton);
                    this.Controls.Add(CameraButton);
                    this.Controls.Add(ShareButton);
                    pictureTaken = true;
                    this.ResumeLayout();

                }

            }

            // Disposed only after the file has been loaded, whichever capture path produced it.
            if (cameraCaptureDialog != null)
            {
                cameraCaptureDialog.Dispose();
                cameraCaptureDialog = null;
            }

        }
        void BackButton_Click(object sender, EventArgs e)
        {
            SendDone();
        }
        /// <summary>
        /// Layout for 240 x 320 resolution
        /// </summary>
        protected override void Layout_240x320()
        {

            Background = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.background_blue.png");
            Header = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.photorequest_header.png");
            ArrowLeft = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.photorequest_al.png");
            ArrowRight = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.photorequest_ar.png");
            BorderTop = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.photorequest_bt.png");
            BorderLeft = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.photorequest_bl.png");
            BorderRight = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.photorequest_br.png");
            BorderBottom = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.photorequest_bb.png");




            // The 105 x 79 box keeps roughly the 4:3 shape of the 640 x 480 capture, and it spans
            // x 67 to 172 and y 101 to 180, which the border bitmaps in Paint_240x320 surround.
            Picture.Location = new System.Drawing.Point(67, 101);
            Picture.Size = new System.Drawing.Size(105, 79);


            MessageText.Location = new System.Drawing.Point(5, 200);
            MessageText.Size = new System.Drawing.Size(230, 69);

           



            // Two-button row: Back covers x 4 to 120 and Accept covers x 120 to 236, leaving a 4
            // pixel margin on the 240 pixel width.
            BackButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_small_240x320.png");
            BackButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_small_pressed_240x320.png");
            BackButton.Location = new System.Drawing.Point(4, 275);
            BackButton.Size = new System.Drawing.Size(116, 21);


            AcceptButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.start_button_small_240x320.png");
            AcceptButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.start_button_small_pressed_240x320.png");
            AcceptButton.Location = new System.Drawing.Point(120, 275);
            AcceptButton.Size = new System.Drawing.Size(116, 21);


            // Three-button row: Cancel covers x 4 to 81, Camera x 82 to 158 and Share x 159 to
            // 236, matching the outer edges of the two-button row.
            CancelButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.cancel_button_240x320.png");
            CancelButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.cancel_button_pressed_240x320.png");
            CancelButton.Location = new System.Drawing.Point(4, 275);
            CancelButton.Size = new System.Drawing.Size(77, 21);


            CameraButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.camera_button_240x320.png");
            CameraButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.camera_button_pressed_240x320.png");
            CameraButton.Location = new System.Drawing.Point(82, 275);
            CameraButton.Size = new System.Drawing.Size(76, 21);


            ShareButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.share_button_240x320.png");
            ShareButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.share_button_pressed_240x320.png");
            ShareButton.Location = new System.Drawing.Point(159, 275);
            ShareButton.Size = new System.Drawing.Size(77, 21);


        }

        /// <summary>
        /// Most positions are about double those in Layout_240x320; for example, the picture at
        /// 134, 201 with size 210 x 159 roughly doubles 67, 101 with size 105 x 79.
        /// </summary>
        protected override void Layout_480x640()
        {
            Background = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.background_blue.png");
            Header = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.photorequest_header.png");
            ArrowLeft = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.photorequest_al.png");
            ArrowRight = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.photorequest_ar.png");
            BorderTop = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.photorequest_bt.png");
            BorderLeft = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.photorequest_bl.png");
            BorderRight = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.photorequest_br.png");
            BorderBottom = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.photorequest_bb.png");




            Picture.Location = new System.Drawing.Point(134, 201);
            Picture.Size = new System.Drawing.Size(210, 159);




            MessageText.Location = new System.Drawing.Point(8, 389);
            MessageText.Size = new System.Drawing.Size(464, 155);

            



            BackButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_small_480x640.png");
            BackButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_small_pressed_480x640.png");
            // Back covers x 7 to 239 and Accept covers x 241 to 473.
            BackButton.Location = new System.Drawing.Point(7, 553);
            BackButton.Size = new System.Drawing.Size(232, 40);


            AcceptButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.start_button_small_480x640.png");
            AcceptButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.start_button_small_pressed_480x640.png");
            AcceptButton.Location = new System.Drawing.Point(241, 553);
            AcceptButton.Size = new System.Drawing.Size(232, 40);

            // Cancel covers x 7 to 161, Camera x 163 to 317 and Share x 319 to 473, with 2 pixel
            // gaps between them.
            CancelButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.cancel_button_480x640.png");
            CancelButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.cancel_button_pressed_480x640.png");
            CancelButton.Location = new System.Drawing.Point(7, 553);
            CancelButton.Size = new System.Drawing.Size(154, 40);


   
            CameraButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.camera_button_480x640.png");
            CameraButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.camera_button_pressed_480x640.png");
            CameraButton.Location = new System.Drawing.Point(163, 553);
            CameraButton.Size = new System.Drawing.Size(154, 40);

            ShareButton.DefaultImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.share_button_480x640.png");
            ShareButton.PressedImage = SeldeTor.ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.share_button_pressed_480x640.png");
            ShareButton.Location = new System.Drawing.Point(319, 553);
            ShareButton.Size = new System.Drawing.Size(154, 40);

        }

        /// <summary>
        /// Left empty so the background is not erased before OnPaint draws its bitmaps.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            
        }


        /// <summary>
        /// Any other resolution returns before drawing, so nothing is painted and the sound never
        /// plays.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            if (this.resolution == SeldeTor.Resolution.WIDTH_480_HEIGHT_640)
            {
                Paint_480x640(e);
            }
            else if (this.resolution == SeldeTor.Resolution.WIDTH_240_HEIGHT_320)
            {
                Paint_240x320(e);
            }
            else
            {
                return;
            }
            if (!soundPlayed)
            {
                // Playing on the first paint ties the sound to the popup appearing on screen
                // rather than to its construction.
                SoundManager.GetInstance().PlaySound("phototask.mp3");
                soundPlayed = true;
            }
        }

        /// <summary>
        /// Order matters because later images draw over earlier ones: the header and background
        /// come first, then the arrows and the frame around the picture box, for example the right
        /// border at x 173, one pixel past the picture's right edge of 172.
        /// </summary>
        protected void Paint_240x320(PaintEventArgs e)
        {
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }
            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 69);
            }
            if (ArrowLeft != null)
            {
                e.Graphics.DrawImage(ArrowLeft, 35, 129);
            }
            if (ArrowRight != null)
            {
                e.Graphics.DrawImage(ArrowRight, 195, 129);
            }
            if (BorderTop != null)
            {

                e.Graphics.DrawImage(BorderTop, 66, 91);
            }
            if (BorderLeft != null)
            {
                e.Graphics.DrawImage(BorderLeft, 53, 93);
            }
            if (BorderRight != null)
            {
                e.Graphics.DrawImage(BorderRight, 173, 93);
            }
            if (BorderBottom != null)
            {
                e.Graphics.DrawImage(BorderBottom, 66, 181);
            }
            
        }
        
        /// <summary>
        /// Same order as Paint_240x320; the frame fits the 210 x 159 picture at 134, 201, with the
        /// right border at x 346 and the bottom border at y 362, just past the picture's edges of
        /// 344 and 360.
        /// </summary>
        protected void Paint_480x640(PaintEventArgs e)
        {
            if (Header != null)
            {
                e.Graphics.DrawImage(Header, 0, 0);
            }
            if (Background != null)
            {
                e.Graphics.DrawImage(Background, 0, 134);
            }
            if (ArrowLeft != null)
            {
                e.Graphics.DrawImage(ArrowLeft, 71, 258);
            }
            if (ArrowRight != null)
            {
                e.Graphics.DrawImage(ArrowRight, 391, 258);
            }
            if (BorderTop != null)
            {

                e.Graphics.DrawImage(BorderTop, 132, 183);
            }
            if (BorderLeft != null)
            {
                e.Graphics.DrawImage(BorderLeft, 107, 187);
            }
            if (BorderRight != null)
            {
                e.Graphics.DrawImage(BorderRight, 346, 187);
            }
            if (BorderBottom != null)
            {
                e.Graphics.DrawImage(BorderBottom, 132, 362);
            }           
        }


        /// <summary>
        /// Re-fetches the task image only while no photo has been captured and the picture still
        /// holds ImageManager's downloading bitmap; the Bitmap cast holds because both sources
        /// assign bitmaps.
        /// </summary>
        public override void RefreshMedia()
        {
            if (PictureFileName.Equals("") && Picture.Image != null && ImageManager.GetInstance().IsDownloadingBitmap((System.Drawing.Bitmap)Picture.Image))
            {
                Picture.Image = ImageManager.GetInstance().GetImage(PhotoTask.GetImageId());
                Picture.Invalidate();
            }
        }
    }
}
