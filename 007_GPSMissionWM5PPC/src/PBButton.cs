/*
 * Picture box used as an image button: it shows DefaultImage at rest and PressedImage while the
 * pointer is held down inside its bounds. It switches back when the pointer moves out or is
 * released.
 */
using System.Drawing;
using System.Windows.Forms;


namespace GPSMissionWM5PPC
{
	class PBButton: PictureBox
	{
		private Image pressedImage;
		private Image defaultImage;

		public Image PressedImage
		{
			get{
				return this.pressedImage;
			}
			set{
				this.pressedImage = value;
			}
		}

		public Image DefaultImage
		{
			get{
				return defaultImage;
			}
			set{
				this.defaultImage    = value;
				// Setting the default image also shows it at once; Update repaints synchronously
				// instead of waiting for the message loop.
				this.Image = value;
				this.Update();
			}
		}
			
		protected override void OnMouseDown(MouseEventArgs e)
		{
			this.Image = this.pressedImage;
			base.OnMouseDown (e);
			this.Update();
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			this.Image = this.DefaultImage;
			base.OnMouseUp (e);
			this.Update();
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
		
			// outside button?
			if ((e.X <0) || (e.X > Size.Width) || (e.Y <0) || (e.Y > Size.Height))
			{
				// set to default image
				if (this.Image != defaultImage)				
				{
					this.Image = defaultImage;
					this.Update();
				}
			}
				// still inside button (so, outside button before?)
			else 
			{
				if (this.Image != pressedImage)
				{
					this.Image = pressedImage;
					this.Update();
				}
			}
			base.OnMouseMove (e);
		}
		public void SetVisible(bool v)
		{
			this.Visible = v;
		}
	}
}
