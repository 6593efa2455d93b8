/*
 * Shows a full-screen tutorial bitmap for the current resolution over a light grey fill, and
 * closes on a tap or on Enter. The constructor stores the resolution before calling Layout(res),
 * and OnPaint uses that stored value to pick the painter. The Layout_ overrides only load the
 * bitmap. Enter closes the popup whether it arrives through ProcessKeyEvent or through the
 * control's own OnKeyDown.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using SeldeTor;

namespace GPSMissionWM5PPC
{
    public class TutorialPopup : PopupControl
    {
        private Bitmap screen;

        Resolution resolution;
        private System.ComponentModel.IContainer components;

        public TutorialPopup(Resolution res)
        {
            resolution = res;
            
            InitializeComponent();

            this.SuspendLayout();

            Layout(res);

            this.ResumeLayout();
        }

        public override void RefreshMedia()
        {
        }

        protected override void Layout_240x320()
        {
            screen = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.tutorial_240x320.png");
        }

        protected override void Layout_480x640()
        {
            screen = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.tutorial_480x640.png");
        }

        protected override void OnPaint(PaintEventArgs e)
        {

            // Resolutions other than these two paint nothing, not even the grey fill.
            if (resolution == Resolution.WIDTH_480_HEIGHT_640)
            {
                Paint_480x640(e);
            }
            else if (resolution == Resolution.WIDTH_240_HEIGHT_320)
            {
                Paint_240x320(e);
            }
        }

        private void Paint_240x320(PaintEventArgs e)
        {
            e.Graphics.Clear(Color.FromArgb(241, 241, 241));

            // If the bitmap failed to load, only the grey fill is shown.
            if (screen != null) e.Graphics.DrawImage(screen, 0, 0);
        }

        private void Paint_480x640(PaintEventArgs e)
        {
            e.Graphics.Clear(Color.FromArgb(241, 241, 241));

            if (screen != null) e.Graphics.DrawImage(screen, 0, 0);
        }

        protected override void OnClick(EventArgs e)
        {
            // Any tap anywhere on the popup dismisses it.
            OnClose();
        }

        public override void ProcessKeyEvent(KeyEventArgs e)
        {
            // Keys other than Enter are ignored.
            if (e.KeyCode == Keys.Enter)
            {
                OnClose();
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                OnClose();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
        }
    }
}
