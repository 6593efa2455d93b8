// Stand-in for the phone's camera dialog (Microsoft.WindowsMobile.Forms.CameraCaptureDialog).
// It opens no window: ShowDialog "takes" a picture by writing a plain JPEG file, stamped with the
// current time, at a new temporary path ending in ".jpg", and hands that path back in FileName.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;

namespace Microsoft.WindowsMobile.Forms
{
    /// <summary>
    /// What the camera is asked to capture.
    /// </summary>
    public enum CameraCaptureMode
    {
        Still = 0
    }

    /// <summary>
    /// The quality asked for a still picture.
    /// </summary>
    public enum CameraCaptureStillQuality
    {
        Normal = 0
    }

    /// <summary>
    /// Camera dialog: ShowDialog writes a new JPEG of Resolution (320x240 when unset) and returns
    /// DialogResult.OK; FileName is "" until then. Every call writes a new file, which the caller
    /// owns and may delete.
    /// </summary>
    public class CameraCaptureDialog : IDisposable
    {
        public Control Owner { get; set; }
        public CameraCaptureMode Mode { get; set; }
        public Size Resolution { get; set; }
        public CameraCaptureStillQuality StillQuality { get; set; }
        public string Title { get; set; }
        public string FileName { get; private set; }

        public CameraCaptureDialog()
        {
            Mode = CameraCaptureMode.Still;
            StillQuality = CameraCaptureStillQuality.Normal;
            Title = "";
            FileName = "";
        }

        /// <summary>
        /// "Takes" the picture: a grey image with the current time written on it, saved as JPEG.
        /// </summary>
        public DialogResult ShowDialog()
        {
            Size size = Resolution.Width > 0 && Resolution.Height > 0 ? Resolution : new Size(320, 240);
            string path = Path.Combine(Path.GetTempPath(), "camera_" + Guid.NewGuid().ToString("N") + ".jpg");
            using (Bitmap picture = new Bitmap(size.Width, size.Height, PixelFormat.Format24bppRgb))
            {
                using (Graphics g = Graphics.FromImage(picture))
                using (Font font = new Font(FontFamily.GenericSansSerif, Math.Max(8, size.Height / 12), GraphicsUnit.Pixel))
                {
                    g.Clear(Color.FromArgb(90, 110, 130));
                    g.DrawString(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), font, Brushes.White, 10, 10);
                }
                picture.Save(path, ImageFormat.Jpeg);
            }
            FileName = path;
            return DialogResult.OK;
        }

        public void Dispose()
        {
        }
    }
}
