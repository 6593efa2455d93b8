/*
 * Shows Text read-only as word-wrapped lines and scrolls it by whole lines. OnPaint measures the
 * line height and line count that ProcessKeyEvent uses to limit scrolling, so Down does nothing
 * before the first paint. New text scrolls back to the top.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SeldeTor;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Read-only, word-wrapped text that scrolls one line per Up or Down key.
	/// </summary>
	public class CustomTextbox : Control
	{
		private int firstLine = 0;
		/// <summary>
		/// Starts at 1 so the division in ProcessKeyEvent works before the first paint.
		/// </summary>
		private int lineHeight = 1;
		private int lineCount = 0;

		public CustomTextbox(Resolution res)
		{
			this.SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint, true);
		}

		protected override void OnTextChanged(EventArgs e)
		{
			firstLine = 0;
			base.OnTextChanged(e);
			Invalidate();
		}

		public void ProcessKeyEvent(KeyEventArgs e)
		{
			// With Height 100, lineHeight 20 and lineCount 8, five lines fit, so firstLine stops
			// at 3.
			if (e.KeyCode == Keys.Down && firstLine + Height / lineHeight < lineCount)
			{
				firstLine++;
				Invalidate();
			}
			else if (e.KeyCode == Keys.Up && firstLine > 0)
			{
				firstLine--;
				Invalidate();
			}
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			e.Graphics.Clear(BackColor);
			string text = Text ?? "";
			lineHeight = Math.Max(1, (int)Math.Ceiling(e.Graphics.MeasureString("A", Font).Height));
			SizeF all = e.Graphics.MeasureString(text, Font, Width);
			lineCount = (int)Math.Ceiling(all.Height / lineHeight);
			using (Brush brush = new SolidBrush(ForeColor))
			{
				// The text is shifted up by firstLine lines.
				e.Graphics.DrawString(text, Font, brush, new RectangleF(0, -firstLine * lineHeight, Width, all.Height + lineHeight));
			}
		}
	}
}
