/*
 * A plain user control that shows one bold "Resolution not supported." label. Callers size it with
 * Layout, which stretches the control and the label to the given width and puts the label's top 10
 * pixels above the vertical centre.
 */
using System.Drawing;
using System.Windows.Forms;
using SeldeTor;

namespace GPSMissionWM5PPC
{
    public class FallbackControl : UserControl
    {
        private Label simpleMessage;
        private System.ComponentModel.IContainer components;

        public FallbackControl()
        {
            InitializeComponent();

            simpleMessage = new Label();
            simpleMessage.Font = GlobalDrawingObjects.fontLargeBold;
            simpleMessage.ForeColor = GlobalDrawingObjects.TextColor;
            simpleMessage.Text = "Resolution not supported.";
            Controls.Add(simpleMessage);
        }

        public void Layout(int width, int height)
        {
            this.Width = width;
            this.Height = height;

            simpleMessage.Width = width;
            simpleMessage.Height = 50;
            // For height 320 the label's top is 150, so its 50-pixel band spans 150 to 200.
            simpleMessage.Location = new Point(0, (height / 2) - 10);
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
