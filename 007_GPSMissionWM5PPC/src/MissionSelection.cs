/*
 * Shows the nearby quests as a list, with each row's name, distance and subscribed state, and
 * opens a detail popup for the selected quest. Data comes from the shared GPSMission object. While
 * updates are enabled, its NewQuests, NewEnvironment and position events are moved onto the UI
 * thread. There, UpdateQuests rebuilds the rows from scratch, and checkUpdateQuest only refreshes
 * the row values when the quest set is unchanged. KnownQuests maps each row index to its
 * WorldObject and links the list view to the quest data. When no quests exist, the list and button
 * are hidden and OnPaint draws either a searching notice or a no-mission notice with the nearest
 * gold distance.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

using ZalleRex;
using SeldeTor;
using GeoFramework;

using AlvaLin;

using GPSMission;
using AWEClientLibrary.WorldModel;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Summary description for MissionSelection.
	/// </summary>
	public sealed class MissionSelection : BaseScreen
	{
		#region Variables
		private System.ComponentModel.IContainer components;

		private GPSMission.GPSMission GPSMissionObj;

		/// <summary>
		/// Maps row index (int) to WorldObject. UpdateQuests rebuilds it together with the list
		/// view rows, so key i and row i always refer to the same quest.
		/// </summary>
		private Hashtable KnownQuests = new Hashtable();
		/// <summary>
		/// Distance in meters to the nearest gold item, or -1 when there is none. The paint methods
		/// draw the gold hint only when the value is above -1.
		/// </summary>
		private double GoldDistance = -1;

		/// <summary>
		/// True until the first NewEnvironment or NewQuests event, and true again after
		/// SetLoadingStatus. While it is true, the paint methods draw only the searching notice and
		/// return.
		/// </summary>
		private bool loadingContent = true;

		private Bitmap Background;
		private Bitmap Seperator;
		private Bitmap GoldIcon;

		private CustomListView QuestsListView;

		private PBButton AcceptButton;

		private bool waiting = false;
		/// <summary>
		/// Set by UpdateQuests when there are no quest entries. It makes the paint methods draw the
		/// no-mission panel where the hidden list would be.
		/// </summary>
		private bool AlternativeContent = false;

		private HighResolutionClock stopwatch = new HighResolutionClock();
		#endregion
		/// <summary>
		/// Selects the paint routine in OnPaint. Any value other than the two handled resolutions
		/// paints nothing.
		/// </summary>
		private Resolution resolution;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// MissionSelection
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.Name = "MissionSelection";
			this.ResumeLayout(false);

		}
		#endregion

		public MissionSelection(GPSMission.GPSMission gpsmission, Resolution res)
		{
			//
			// Required for Windows Form Designer support
			//
			GPSMissionObj = gpsmission;
			resolution = res;
			InitializeComponent();
			this.SuspendLayout();

			// The list view and button are created before Layout(res) because the Layout_
			// overrides set their locations, sizes and images.
			this.QuestsListView = new CustomListView(res);
			this.QuestsListView.BackColor = GlobalDrawingObjects.BackgroundColor;
			this.QuestsListView.ForeColor = GlobalDrawingObjects.TextColor;
			this.QuestsListView.Font = GlobalDrawingObjects.defaultFont;
			this.Controls.Add(QuestsListView);

			this.AcceptButton = new PBButton();
			AcceptButton.Click += new EventHandler(AcceptButton_Click);
			this.Controls.Add(AcceptButton);

			this.Layout(res);
			this.ResumeLayout();

			// Fills the list once from the current quest entries. Event-driven updates only start
			// after enableUpdates.
			this.UpdateQuests();
		}	

		// =======================================================================

		public override void enableUpdates()
		{
			// disableUpdates removes these handlers using fresh delegate instances. That works
			// because delegates compare equal by target and method. Each enableUpdates call should
			// be matched by a disableUpdates call.
			GPSMissionObj.NewQuests += new GPSMissionGeneralUpdateHandler(gpsmission_NewQuests);
			GPSMissionObj.NewEnvironment +=new GPSMissionGeneralUpdateHandler(gpsmission_NewEnvironment);
			GPSMissionObj.GPSPositionUpdate +=new GPSPositionUpdateHandler(gpsmission_GPSPositionUpdate);

			// Rebuilds right away so that changes made while updates were off show up.
			this.UpdateQuests();
		}

		public override void disableUpdates()
		{
			GPSMissionObj.NewQuests -= new GPSMissionGeneralUpdateHandler(gpsmission_NewQuests);
			GPSMissionObj.NewEnvironment -=new GPSMissionGeneralUpdateHandler(gpsmission_NewEnvironment);
			GPSMissionObj.GPSPositionUpdate -=new GPSPositionUpdateHandler(gpsmission_GPSPositionUpdate);
		}

		// =======================================================================

		private void gpsmission_NewEnvironment()
		{
			// Like the other handlers, the work is queued onto the UI thread when the event comes
			// from another thread.
			if (this.InvokeRequired)
			{
				this.BeginInvoke(new UpdateQuestsDelegate(gpsmission_NewEnvironment));
				return;
			}
			// Any environment update ends the searching state, even when no quests came with it.
			loadingContent = false;

			if (this.GPSMissionObj.CloseGold != null)
			{
				// Starts empty so the first gold item always becomes the minimum. The loop then
				// keeps the smallest distance to the current position.
				Distance minDist = new Distance();

				foreach (Item item in this.GPSMissionObj.CloseGold)
				{
					Distance dist = item.GetDistanceTo(this.GPSMissionObj.CurrentPosition);

					if (minDist.IsEmpty || dist.IsLessThan(minDist))
						minDist = dist;
				}

				GoldDistance = minDist.ToMeters().Value;
				// A zero meter value is mapped to the same -1 sentinel, so no gold hint is drawn
				// for it.
				if (GoldDistance == 0)
					GoldDistance = -1;
			}
			else
				GoldDistance = -1;

			// Triggers a repaint so the gold hint matches the new distance.
			this.Invalidate();
		}
		// =======================================================================
		private delegate void UpdateQuestsDelegate();

		private void gpsmission_GPSPositionUpdate(GPSHelperEventArgs currentGPSData)
		{
			// Each position fix queues checkUpdateQuest on the UI thread. BeginInvoke is used
			// without an InvokeRequired check, so the control's handle must already exist when
			// position updates arrive.
			this.BeginInvoke(new UpdateQuestsDelegate(checkUpdateQuest));
		}

		// =======================================================================

		protected override void Layout_480x640()
		{
			// Loads the 480x640 bitmaps. The button is placed along the bottom (y 438 to 478) and
			// the list fills the area above it (y 8 to 434).
			this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.screen_back_480x640.png");
			this.Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.seperator.png");
			this.GoldIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.gold_icon.png");

			this.AcceptButton.Location = new Point(6, 438);
			this.AcceptButton.Size = new Size(468, 40);
			this.AcceptButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.accept_button_480x640.png");
			this.AcceptButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.accept_button_pressed_480x640.png");

			this.QuestsListView.Location = new Point(8, 8);
			this.QuestsListView.Size = new Size(466, 426);
		}

		// =======================================================================

		protected override void Layout_240x320()
		{
			// The 240x320 counterpart of Layout_480x640: the button spans y 219 to 239 and the
			// list spans y 4 to 217.
			this.Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.screen_back_240x320.png");
			this.Seperator = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.seperator.png");
			this.GoldIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.gold_icon.png");

			this.AcceptButton.Location = new Point(4, 219);
			this.AcceptButton.Size = new Size(233, 20);
			this.AcceptButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.accept_button_240x320.png");
			this.AcceptButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.accept_button_pressed_240x320.png");

			this.QuestsListView.Location = new Point(4, 4);
			this.QuestsListView.Size = new Size(233, 213);
		}

		// =======================================================================

		private void AcceptButton_Click(object sender, EventArgs e)
		{
			// The selected row index is looked up in KnownQuests, and an index with no quest shows
			// an error dialog instead. Parent must be a MainForm, or the casts throw.
			if(KnownQuests.ContainsKey(QuestsListView.SelectedIndex))
			{
				((MainForm)Parent).ShowScreenAsPopup(
					new MissionDetailPopup(GPSMissionObj, (WorldObject)KnownQuests[QuestsListView.SelectedIndex], ((MainForm)Parent).DefaultResolution),false
					);
			}
			else
			{
				((MainForm)Parent).DoErrorDialog("Could not find quest", false);
			}
		}

		// =======================================================================

		protected override void OnLostFocus(EventArgs e)
		{
			// While waiting, the wait cursor is shown only when this screen has focus. It is reset
			// on losing focus and set again on regaining it.
			if (waiting)
				Cursor.Current = Cursors.Default;

			base.OnLostFocus(e);
		}

		// =======================================================================

		protected override void OnGotFocus(EventArgs e)
		{
			if (waiting)
				Cursor.Current = Cursors.WaitCursor;

			base.OnGotFocus(e);
		}

		// =======================================================================

		private void checkUpdateQuest()
		{
			stopwatch.StartWatch();
			// We need the real number of entries.
			ArrayList tempQuestEntries = this.GPSMissionObj.QuestEntries;

			stopwatch.ReadWatch();

			// A different count means rows were added or removed, so a full rebuild is needed.
			// With the same count, the ids are compared row by row.
			if (tempQuestEntries.Count != this.QuestsListView.Items.Items.Count)
			{
				this.UpdateQuests();
			}
			else
			{
				// See if all Quest are already in KnownQuests

				for (int i = 0; i < tempQuestEntries.Count; i++)
				{
					// Row ids come from updateQuestEntries, which parses the quest id. The first
					// mismatch, such as a reordered or replaced quest, triggers a full rebuild and
					// ends the scan.
					if (Int64.Parse(((WorldObject)tempQuestEntries[i]).GetId()) != ((CustomListViewItem)QuestsListView.Items.Items[i]).id)
					{
						this.UpdateQuests();
						return;
					}
				}

				stopwatch.ReadWatch();
				// The same quests are in the same order, so only each row's distance, name and
				// subscription state are refreshed.
				this.updateQuestEntries();
			}
		}


		private void UpdateQuests()
		{
			// The map and the rows are cleared together so that key i and row i stay aligned.
			this.KnownQuests.Clear();
			this.QuestsListView.Items.Clear();

			ArrayList tempQuestEntries = this.GPSMissionObj.QuestEntries;

			int i = 0;
			foreach (WorldObject thisWO in tempQuestEntries)
			{
				// Adds a placeholder row with id -1. updateQuestEntries fills in the real values,
				// so KnownQuests must be populated before it is called.
				QuestsListView.Items.Add(new CustomListViewItem(-1, "", false, ""));

				this.KnownQuests.Add(i, thisWO);
				i++;
			}

			updateQuestEntries();

			// With no entries, the list and button are hidden and AlternativeContent makes OnPaint
			// draw the no-mission panel instead.
			if(tempQuestEntries.Count > 0)
			{
				this.AlternativeContent = false;
				this.QuestsListView.Show();
				this.AcceptButton.Show();
			}
			else
			{
				this.QuestsListView.Hide();
				this.AcceptButton.Hide();
				this.AlternativeContent = true;
			}

			this.QuestsListView.Invalidate();
		}

		// =======================================================================

		private void updateQuestEntries()
		{
			// Read once so that every row is measured from the same position.
			TemporaryPosition currentPosition = this.GPSMissionObj.CurrentPosition;

			foreach (DictionaryEntry thisDE in KnownQuests)
			{
				WorldObject thisWO = (WorldObject)thisDE.Value;

				// The key is the row index, so each quest is written into its own row even though
				// Hashtable enumeration has no fixed order.
				int index = (int)thisDE.Key;

				// Update some values
				bool IsActive = false;
				// A quest counts as active when its render modifiers include SUBSCRIBED; it is
				// passed to the row as Subscribed.
				if (thisWO.GetRenderModifiers() != null && thisWO.GetRenderModifiers().Contains(RenderModifier.SUBSCRIBED))
					IsActive = true;
				else
					IsActive = false;

				// Update the distance
				string DistanceToSet = "";
				// Example: 1234.56 m rounds to 1234.6, which is at least 1000, so it is divided to
				// 1.2346 and rounded to 1.2, giving " 1.2 km". 532.44 m gives " 532.4 m". Without
				// a valid position, the row shows " ??? m".
				if (currentPosition != null && currentPosition.IsValid())
				{
					double dist = thisWO.GetDistanceTo(currentPosition).ToMeters().Value;
					dist = Math.Round(dist, 1);

					if (dist < 1000)
					{
						DistanceToSet += " " + dist + " m";
					}
					else
					{
						dist = dist / 1000.0f;
						dist = Math.Round(dist, 1);
						DistanceToSet += " " + dist + " km";
					}
				}
				else
				{
					DistanceToSet += " ??? m";
				}

				// The id set below is what checkUpdateQuest compares against. GetId must return a
				// numeric string, or Int64.Parse throws.
				CustomListViewItem thisCustomQuestEntry = QuestsListView.Items[index];

				// Update all parameters of the quest
				thisCustomQuestEntry.id = Int64.Parse(thisWO.GetId());
				thisCustomQuestEntry.Name = thisWO.GetNiceName();
				thisCustomQuestEntry.Subscribed = IsActive;
				thisCustomQuestEntry.Distance = DistanceToSet;

				QuestsListView.Items[index] = thisCustomQuestEntry;
			}
			// Refresh repaints the list immediately instead of waiting for a later invalidation.
			QuestsListView.Refresh();
		}
		// =======================================================================

		public void SetLoadingStatus()
		{
			// Puts the screen back into the searching state until the next NewQuests or
			// NewEnvironment event. The change becomes visible on the next repaint.
			loadingContent = true;
		}

		// =======================================================================

		private void gpsmission_NewQuests()
		{
			// The flag is cleared on the event's thread, while the rebuild is queued onto the UI
			// thread.
			loadingContent = false;
			this.BeginInvoke(new UpdateQuestsDelegate(UpdateQuests));
		}

		// =======================================================================

		protected override void  OnPaint(PaintEventArgs e)
		{

			// Only the background and notices are drawn here. The list view and button paint
			// themselves as child controls.
			if (this.resolution == Resolution.WIDTH_480_HEIGHT_640)
				Paint_480x640(e);
			else if (this.resolution == Resolution.WIDTH_240_HEIGHT_320)
				Paint_240x320(e);
		}

		// =======================================================================

		protected void Paint_240x320(PaintEventArgs e)
		{
			if (Background != null)
				e.Graphics.DrawImage(Background,0,0);

			// The searching notice takes precedence and returns early, so neither the no-mission
			// panel nor the gold hint is drawn while loading.
			if (loadingContent)
			{
				Pen p = new Pen(Color.Red, 3);
				e.Graphics.DrawRectangle(p,13, 43, 214, 64);

				e.Graphics.DrawString("Searching for Missions", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 40.0f,68.0f);

				p.Dispose();
				return;
			}

			if (AlternativeContent)
			{
				Pen p = new Pen(Color.Red, 3);
				e.Graphics.DrawRectangle(p, 13, 43, 214, 64);
				e.Graphics.DrawString("No Mission in this region.", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 40.0f,68.0f);

				// The gold hint appears only when GoldDistance holds a real distance. The format
				// "####,#" gives a whole number with group separators, so 1234.4 becomes 1,234
				// under en-US.
				if (GoldDistance > -1)
				{
					e.Graphics.DrawImage(this.GoldIcon, 15, 190);

					e.Graphics.DrawString("There is a gold stash in the area.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25.0f,129.0f);
					e.Graphics.DrawString("Look for it on the map.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25.0f,144.0f);

					e.Graphics.DrawString("Gold", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 91.0f,208.0f);
					e.Graphics.DrawString(GoldDistance.ToString("####,#") + " m", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 172.0f,208.0f);
				}

				if (Seperator != null)
					e.Graphics.DrawImage(Seperator, 0, 240);
				p.Dispose();
			}
		}

		// =======================================================================

		protected void Paint_480x640(PaintEventArgs e)
		{
			if (Background != null)
				e.Graphics.DrawImage(Background,0,0);

			// Same structure as Paint_240x320, with every coordinate doubled for the larger
			// screen.
			if (loadingContent)
			{
				Pen p = new Pen(Color.Red, 3);
				e.Graphics.DrawRectangle(p, 26, 86, 428, 128);

				e.Graphics.DrawString("Searching for Missions", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 80.0f,136.0f);

				p.Dispose();
				return;
			}

			if (AlternativeContent)
			{
				Pen p = new Pen(Color.Red, 3);
				e.Graphics.DrawRectangle(p, 26, 86, 428, 128);

				e.Graphics.DrawString("No Mission in this region.", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 80.0f,136.0f);

				if (GoldDistance > -1)
				{
					e.Graphics.DrawImage(this.GoldIcon, 30, 380);

					e.Graphics.DrawString("There is a gold stash in the area.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 50.0f,258.0f);
					e.Graphics.DrawString("Look for it on the map.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 50.0f,288.0f);

					e.Graphics.DrawString("Gold", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 182.0f,416.0f);
					e.Graphics.DrawString(GoldDistance.ToString("####,#") + " m", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 344.0f,416.0f);
				}

				if (Seperator != null)
					e.Graphics.DrawImage(Seperator, 0, 480);

				p.Dispose();
			}
		}

		// =======================================================================

		public override void RefreshMedia()
		{
		}

		// =======================================================================

		public override void ProcessKeyEvent(KeyEventArgs e)
		{
			// Return acts like the accept button. Every key, Return included, is then passed on to
			// the list view.
			if (e.KeyCode == Keys.Return)
			{
				this.AcceptButton_Click(null, null);
			}
			this.QuestsListView.ProcessKeyEvent(e);
		}

	} // Class
} // Namespace
