/*
 * A PictureBox that shows one of three caller-supplied images according to State. Setting State
 * assigns the matching image and calls Update so the box repaints at once.
 */
using System.Drawing;
using System.Windows.Forms;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Shows a red, yellow or green light image.
	/// </summary>
	class StopLightControl : PictureBox
	{
	public enum StopLightControlState
		{
			Red,Yellow,Green
		};

		private Image m_yellow;
		public Image Yellow
		{
			get { return m_yellow; }
			set { m_yellow = value;}
		}

		private Image m_red;
		public Image Red
		{
			get { return m_red; }
			set { m_red = value;}
		}

		private Image m_green;
		public Image Green
		{
			get { return m_green; }
			set { m_green = value;}
		}

		private StopLightControlState m_state;
		public StopLightControlState State
		{
			get { return m_state; }
			// The image reference is read at assignment time, so images changed later show only
			// after State is set again; a null image leaves the box empty.
			set 
			{ 
					m_state = value;
				#region Paint
				switch(m_state)
				{
					case StopLightControlState.Green:
					Image = m_green;
					Update();
					break;
					case StopLightControlState.Yellow:
					Image = m_yellow; 
					Update();
					break;
					case StopLightControlState.Red:
					Image = m_red; 
					Update();
					break;
				}
				#endregion
			}
		}

		public StopLightControl()
		{

		}
	}

}
