using System.Drawing;
using SeldeTor;
using System.Windows.Forms;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Summary description for NoBackgroundLabel.
	/// </summary>
	class NoBackgroundLabel : UserControl
	{		
		/// <summary>
		/// Paints alternate between two passes. The first pass hides the label and repaints the
		/// parent under it; the second pass draws only the text. The result is text that looks
		/// see-through.
		/// </summary>
		private bool bPaintOnce = false;
		public string Text;

		public NoBackgroundLabel()
		{

		}
		
		protected override void OnPaintBackground(PaintEventArgs e)
		{
			//prevents erasing background to avoid flicker
   
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			if(bPaintOnce == false)		//This is required because at the start of the system there is no surface belonging to the background canvas.
			{
				bPaintOnce = true;		//After that label has been overwriting on the background, we need to refresh its parent to make the background and overlaying label visible together
				this.Visible = false;
				// The parent repaints just the clip area while the label is hidden. Parent must be
				// set before the first paint.
				this.Parent.Invalidate(e.ClipRectangle);
				this.Parent.Update();
				this.Visible = true;
			}
			else
			{
				bPaintOnce = false;
				Font font = new Font("Arial", 12, FontStyle.Bold);
				e.Graphics.DrawString(Text,font,GlobalDrawingObjects.blackBrush, 
										        0,0);
				font.Dispose();
			}
		}
	}
}
