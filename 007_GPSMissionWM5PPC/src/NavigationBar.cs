using System;
using System.Drawing;
using System.Collections;
using System.Windows.Forms;
using SeldeTor;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Elemen tab navigasi
	/// </summary>
	public sealed class NavigationBar : BaseScreen
	{
		//################################# EVENT HANDLER ###################################
		#region SelectedIndexChanged Event
		// Type of Event Handler (the delegate / action prototype)
	    //Deklarasi fungsi dari delegasi NavigationBarChangedHandler
		public event NavigationBarChangedHandler SelectedIndexChanged;
		#endregion
		
		///################################ ATTRIBUTES #########################################
		#region private variable
		private System.ComponentModel.IContainer components = null;
		private System.Drawing.Bitmap Background;
		private PictureBox navigationText;
		private ArrayList Tabs = null;
		private PBButton LeftButton;
		private PBButton RightButton;
		private int selectedIndex = 0;
		private Resolution resolution;
		#endregion
		///################################# PROPERTY ##########################################
		#region public property
		public int SelectedIndex {
            get { return selectedIndex; }
        }
        #endregion
		#region Construktor And Deconstruktor
		public NavigationBar(Resolution res)
		{
			this.resolution = res;
			InitializeComponent();
			SuspendLayout();
			
			this.navigationText = new PictureBox();
			this.Controls.Add(this.navigationText);
			/**===========PBButton==========*/
		    this.LeftButton	= new PBButton();
			this.LeftButton.Click += new EventHandler( LeftButton_Click );
			this.Controls.Add(this.LeftButton);
			// BringToFront keeps the arrow buttons above navigationText, which was added first and
			// spans the full width under them.
			this.LeftButton.BringToFront();
			
		    this.RightButton = new PBButton();
		    this.RightButton.Click += new EventHandler( RightButton_Click );
			this.Controls.Add(this.RightButton);
			this.RightButton.BringToFront();
			
			// Layout runs after the buttons and navigationText exist, because both layout methods
			// set their size, position and images.
			this.Layout(res);
			
			ResumeLayout();
			// Tabs is created only here, so the strip must get items through AddItem before any
			// button, SetIndex or GoLeft/GoRight call.
			this.Tabs = new ArrayList();
		}
		
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if( components != null )
					components.Dispose();
			}
			base.Dispose( disposing );
		}
		#endregion
		#region Component Designer generated code
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NavigationBar));
			this.SuspendLayout();
			// 
			// NavigationBar
			// 
			this.Name = "NavigationBar";
			this.ResumeLayout(false);
		}
		#endregion
		///################################ FORM EVENTS ##################################
		#region Layout Methods
		protected override void Layout_240x320()
		{
			this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.nav_back_240x320.png");
			this.navigationText.Location	= new Point( 0, 32 );
			this.navigationText.Size		= new Size( 240, 26 );
			this.LeftButton.Location		= new Point( 4,  33 );
			this.LeftButton.Size			= new Size(21, 21 );
			this.LeftButton.DefaultImage	= ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.nav_button_left_240x320.png");
			this.LeftButton.PressedImage	= ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.nav_button_left_pressed_240x320.png");
			this.RightButton.Location		= new Point( 215, 33 );
			this.RightButton.Size			= new Size(21, 21);
			this.RightButton.DefaultImage	= ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.nav_button_right_240x320.png");
			this.RightButton.PressedImage	= ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.nav_button_right_pressed_240x320.png");
		}
		
		protected override void Layout_480x640()
		{
			this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.nav_back_480x640.png");
			this.navigationText.Location	= new Point(0, 65 );
			this.navigationText.Size		= new Size(480, 49 );
			this.LeftButton.Location		= new Point( 7, 67 );
			this.LeftButton.Size			= new Size(40, 40 );
			this.LeftButton.DefaultImage	= ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.nav_button_left_480x640.png");
			this.LeftButton.PressedImage	= ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.nav_button_left_pressed_480x640.png");
			this.RightButton.Location		= new Point( 433, 67 );
			this.RightButton.Size			= new Size(40, 40 );
			this.RightButton.DefaultImage	= ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.nav_button_right_480x640.png");
			this.RightButton.PressedImage	= ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.nav_button_right_pressed_480x640.png");
		}
		#endregion
		///###################################### OTHER EVENT HANDLER #########################
		#region RightButton_Click
		// Event Lokal - Right Button CLick Even
		private void RightButton_Click(object sender, EventArgs e) {
			this.selectedIndex++;
			// The modulo wraps past the last tab back to index 0, e.g. 3 tabs: 2 -> 3 -> 0. With
			// no tabs Count is zero and the modulo throws DivideByZeroException.
			this.selectedIndex %= this.Tabs.Count;
			this.OnSelectedIndexChanged();
		}
		#endregion
		#region LeftButton_Click
		// Event Lokal - Left Button CLick Even
		private void LeftButton_Click(object sender, EventArgs e) {
			this.selectedIndex--;
			// C# % keeps the sign of the dividend, so -1 % n stays -1; adding Count first brings
			// index 0 round to the last tab, e.g. 3 tabs: 0 -> -1 -> 2.
			if (this.selectedIndex < 0)
				this.selectedIndex += this.Tabs.Count;
			this.selectedIndex %= this.Tabs.Count;
			this.OnSelectedIndexChanged();
		}
		#endregion
		#region AddItem
		//Menambah Elemen Menu
		public void AddItem(NavigationBarItem item)
        {
            this.Tabs.Add(item);
        }
		#endregion
		#region setIndex
		//Mengatur Current Index
		public void SetIndex(int i) {
			selectedIndex = i;
			// Only an index past the end wraps; a negative argument stays negative and makes the
			// lookup in OnSelectedIndexChanged throw.
			selectedIndex %= this.Tabs.Count;
			OnSelectedIndexChanged();
		}
		//Mengatur Current Index Innernya
		public void GoRight() {
			// Passes null sender and args; the click handlers use neither.
			this.RightButton_Click(null, null);
		}
		//Mengatur Current Index Innernya
		public void GoLeft() {
			this.LeftButton_Click(null, null);
		}
		#endregion
		#region setIndex
		//Mengatur Current Index Berdasarkan Nama
		public void SetIndex(String itemname) {
			// Picks the first tab whose Text matches exactly; if none matches, the index is left
			// alone and no event is raised.
			for (int i = 0; i < this.Tabs.Count; ++i) {
				if (((NavigationBarItem) this.Tabs[i]).Text == itemname) {
					SetIndex( i );
					return;
				}
			}
		}
		#endregion
		#region removeItem
		//Removing item with a given texttag
		public void RemoveItem( String itemname ) {
			// The loop breaks straight after Remove because changing an ArrayList while
			// enumerating it makes the enumerator throw on the next step.
			foreach ( NavigationBarItem item in this.Tabs ){
				if (item.Text == itemname) {
					// A tab before the selected one moves the selected tab down by one.
					if (this.Tabs.IndexOf( item ) < selectedIndex)
						selectedIndex--;
					this.Tabs.Remove( item );
					break;
				}
			}
			// The index is wrapped after the removal even if nothing was removed, and the change
			// event is raised either way. With no tab left there is nothing to show or announce.
			if (this.Tabs.Count == 0)
				return;
			selectedIndex %= this.Tabs.Count;
			OnSelectedIndexChanged();
		}
		#endregion
		#region other event handler
		private void OnSelectedIndexChanged() {
			// Shows the chosen tab's image before telling listeners, so handlers see the strip
			// already updated.
			this.navigationText.Image = ((NavigationBarItem) this.Tabs[this.selectedIndex]).Background;
			// The null check keeps a strip with no subscribers from throwing when the index
			// changes.
			if (SelectedIndexChanged != null) {
				SelectedIndexChanged((NavigationBarItem) this.Tabs[this.selectedIndex]);
			}
		}

        protected override void OnPaint(PaintEventArgs e)
        {
			// Background is set only by the layout methods, so painting depends on one of them
			// having run.
			e.Graphics.DrawImage (this.Background, 0, 0);
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
			// Override here to prevent flickering caused by painting background
        }
		public override void RefreshMedia(){
		}
        #endregion
	}
}
