using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using AWEClientLibrary.Client;
using AWEClientLibrary.Protocol;
using AWEClientLibrary.WorldModel;
using GPSMission;
using SeldeTor;
using ZalleRex;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// The one main form: creates the game and the screens, shows the screens under the
	/// navigation bar with the status bar below, queues the popups, forwards keys and hands the
	/// server's replies to the client library on the UI thread.
	/// </summary>
	public class MainForm : Form, IGPSMissionGUI
	{
		private const string MissionsTab = "Missions";
		private const string RiddleTab = "Riddle";
		private const string StatusTab = "Status";

		private static MainForm instance;

		private Resolution resolution;
		private GPSMission.GPSMission gpsMission;
		private NavigationBar navigationBar;
		private StatusBarControl statusBar;
		private MissionSelection missionSelection;
		private RiddleScreen riddleScreen;
		private StatusScreen statusScreen;
		private BaseScreen currentScreen;
		private Rectangle screenArea;
		private Rectangle popupArea;
		/// <summary>Popups in the order they came; the first one is on top.</summary>
		private ArrayList popups = new ArrayList();
		private StartupPopup startupPopup;
		private LoginPopup loginPopup;
		private Timer mediaTimer;
		private bool photoMode;
		private WayMarking wayMarking;
		private CustomMessageHandler recordKey;
		private bool waiting;

		public static MainForm getInstance()
		{
			return instance;
		}

		public Resolution DefaultResolution
		{
			get { return resolution; }
		}

		/// <summary>
		/// The form fills a screen of the given size; 240x320 and 480x640 have layouts, any other
		/// size shows FallbackControl.
		/// </summary>
		public MainForm(Size screen)
		{
			instance = this;
			Text = "GPS Mission";
			FormBorderStyle = FormBorderStyle.FixedSingle;
			MaximizeBox = false;
			ClientSize = screen;
			BackColor = GlobalDrawingObjects.BackgroundColor;

			if (screen == new Size(240, 320))
			{
				resolution = Resolution.WIDTH_240_HEIGHT_320;
			}
			else if (screen == new Size(480, 640))
			{
				resolution = Resolution.WIDTH_480_HEIGHT_640;
			}
			else
			{
				resolution = Resolution.UNSUPPORTED;
				FallbackControl fallback = new FallbackControl();
				fallback.Layout(screen.Width, screen.Height);
				Controls.Add(fallback);
				return;
			}
			// Navigation bar, screen and status bar heights: 59/241/20 (low) or 114/486/40 (high).
			int scale = screen.Width / 240;
			int navigationHeight = scale == 1 ? 59 : 114;
			int statusHeight = 20 * scale;
			screenArea = new Rectangle(0, navigationHeight, screen.Width, screen.Height - statusHeight - navigationHeight);
			popupArea = new Rectangle(0, 0, screen.Width, screen.Height - statusHeight);

			gpsMission = new GPSMission.GPSMission(this);
			gpsMission.StartupProgress += new StartupProgressHandler(gpsMission_StartupProgress);
			gpsMission.ServerStatusUpdate += new StatusUpdateEventHandler(gpsMission_ServerStatusUpdate);
			gpsMission.NewNews += new NewNewsHandler(gpsMission_NewNews);
			gpsMission.NewMessage += new NewMessageHandler(gpsMission_NewMessage);
			gpsMission.GameModeChanged += new GameModeChangedHandler(gpsMission_GameModeChanged);
			gpsMission.ItemPickup += new ItemPickupHandler(gpsMission_ItemPickup);
			gpsMission.NewPhotoTask += new NewPhotoTaskHandler(gpsMission_NewPhotoTask);

			SuspendLayout();
			navigationBar = new NavigationBar(resolution);
			navigationBar.Bounds = new Rectangle(0, 0, screen.Width, navigationHeight);
			Controls.Add(navigationBar);

			missionSelection = new MissionSelection(gpsMission, resolution);
			riddleScreen = new RiddleScreen(gpsMission, resolution);
			statusScreen = new StatusScreen(gpsMission, resolution);
			MapScreen mapScreen = new MapScreen(gpsMission, resolution);
			foreach (BaseScreen screenControl in new BaseScreen[] { missionSelection, riddleScreen, statusScreen, mapScreen })
			{
				screenControl.Bounds = screenArea;
				screenControl.Visible = false;
				Controls.Add(screenControl);
			}

			statusBar = new StatusBarControl(gpsMission, resolution);
			statusBar.Bounds = new Rectangle(0, screen.Height - statusHeight, screen.Width, statusHeight);
			Controls.Add(statusBar);
			ResumeLayout();

			navigationBar.SelectedIndexChanged += new NavigationBarChangedHandler(navigationBar_SelectedIndexChanged);
			navigationBar.AddItem(Tab(MissionsTab, missionSelection, "tab_missions"));
			navigationBar.AddItem(Tab(StatusTab, statusScreen, "tab_status"));
			navigationBar.AddItem(Tab("Map", mapScreen, "tab_map"));
			navigationBar.SetIndex(MissionsTab);

			mediaTimer = new Timer();
			mediaTimer.Interval = 1000;
			mediaTimer.Tick += new EventHandler(mediaTimer_Tick);
		}

		private NavigationBarItem Tab(string text, BaseScreen screenControl, string image)
		{
			string folder = resolution == Resolution.WIDTH_240_HEIGHT_320 ? "Graphics_240x320" : "Graphics_480x640";
			return new NavigationBarItem(text, screenControl, ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC." + folder + "." + image + ".png"));
		}

		/// <summary>
		/// The splash comes up first; then the game starts.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			if (gpsMission != null)
			{
				// The riddle screen posts its riddles with BeginInvoke, which needs its window even
				// while the screen is hidden.
				IntPtr riddleWindow = riddleScreen.Handle;
				// The hardware record key opens way marking with the camera.
				recordKey = new CustomMessageHandler(new HotkeyButtonCallBack(RecordKeyPressed));
				RegisterHKeys.RegisterRecordKey(recordKey.Hwnd);
				startupPopup = new StartupPopup(gpsMission, resolution);
				ShowScreenAsPopup(startupPopup, false);
				mediaTimer.Enabled = true;
				gpsMission.Start();
			}
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			if (gpsMission != null)
			{
				mediaTimer.Enabled = false;
				gpsMission.Shutdown();
			}
			base.OnFormClosed(e);
		}

		#region Screens and popups

		private void navigationBar_SelectedIndexChanged(NavigationBarItem current)
		{
			BaseScreen next = (BaseScreen)current.Value;
			if (currentScreen != null && currentScreen != next)
			{
				currentScreen.disableUpdates();
				currentScreen.Visible = false;
			}
			currentScreen = next;
			currentScreen.Visible = true;
			currentScreen.enableUpdates();
		}

		/// <summary>
		/// Queues a popup: it comes up at once when no other popup is up, else it waits right
		/// behind the ones before it until they have closed. May be called from any thread.
		/// </summary>
		public void ShowScreenAsPopup(PopupControl popup, bool flag)
		{
			if (InvokeRequired)
			{
				BeginInvoke(new ShowPopupDelegate(ShowScreenAsPopup), new object[] { popup, flag });
				return;
			}
			popup.Bounds = popupArea;
			popup.PopupClosed += delegate { ClosePopup(popup); };
			Controls.Add(popup);
			if (popups.Count == 0)
			{
				popup.BringToFront();
				popup.Focus();
			}
			else
			{
				Controls.SetChildIndex(popup, Controls.GetChildIndex((Control)popups[popups.Count - 1]) + 1);
			}
			popups.Add(popup);
		}

		private delegate void ShowPopupDelegate(PopupControl popup, bool flag);

		private void ClosePopup(PopupControl popup)
		{
			popups.Remove(popup);
			if (popup == loginPopup)
			{
				loginPopup = null;
			}
			if (popup == startupPopup)
			{
				startupPopup = null;
			}
			Controls.Remove(popup);
			popup.Dispose();
			if (popups.Count > 0)
			{
				((Control)popups[0]).Focus();
			}
			else if (currentScreen != null)
			{
				currentScreen.Focus();
			}
		}

		private void CloseStartupPopup()
		{
			if (startupPopup != null)
			{
				startupPopup.ClosePopup();
			}
		}

		private void mediaTimer_Tick(object sender, EventArgs e)
		{
			if (currentScreen != null)
			{
				currentScreen.RefreshMedia();
			}
			foreach (BaseScreen popup in popups.ToArray())
			{
				popup.RefreshMedia();
			}
		}

		/// <summary>
		/// Keys go to the popup that is up, else Left and Right switch the tabs (outside text
		/// boxes) and the other keys go to the screen. Arrow keys outside text boxes do not move
		/// the focus.
		/// </summary>
		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			KeyEventArgs e = new KeyEventArgs(keyData);
			bool inTextBox = FocusedControl() is TextBox;
			if (keyData == Keys.F1 && gpsMission != null && gpsMission.Configuration.GetConfig(Config.KEY_CHEATING) == bool.TrueString)
			{
				// The left soft key opens the debug panel when the config allows cheating.
				ShowScreenAsPopup(new Cheating(gpsMission, resolution), false);
				return true;
			}
			if (popups.Count > 0)
			{
				((BaseScreen)popups[0]).ProcessKeyEvent(e);
			}
			else if ((keyData == Keys.Left || keyData == Keys.Right) && !inTextBox)
			{
				if (keyData == Keys.Left)
				{
					navigationBar.GoLeft();
				}
				else
				{
					navigationBar.GoRight();
				}
			}
			else if (currentScreen != null)
			{
				currentScreen.ProcessKeyEvent(e);
			}
			bool arrow = keyData == Keys.Left || keyData == Keys.Right || keyData == Keys.Up || keyData == Keys.Down;
			return (arrow && !inTextBox) || base.ProcessCmdKey(ref msg, keyData);
		}

		private Control FocusedControl()
		{
			Control focused = ActiveControl;
			while (focused is ContainerControl && ((ContainerControl)focused).ActiveControl != null)
			{
				focused = ((ContainerControl)focused).ActiveControl;
			}
			return focused;
		}

		#endregion

		#region Game events

		private void gpsMission_StartupProgress(StartupEventArgs args)
		{
			if (args.LoginMissing)
			{
				// First start: the login, then the tutorial.
				CloseStartupPopup();
				ShowLoginPopup();
				ShowScreenAsPopup(new TutorialPopup(resolution), false);
			}
		}

		private void ShowLoginPopup()
		{
			loginPopup = new LoginPopup(gpsMission, resolution);
			loginPopup.OnLogin += new OnLoginHandler(gpsMission.Login);
			ShowScreenAsPopup(loginPopup, false);
		}

		/// <summary>
		/// The splash closes once the server has answered the login.
		/// </summary>
		private void gpsMission_ServerStatusUpdate(StatusUpdateEventArgs status)
		{
			if (status.Status.Type != StatusType.Searching)
			{
				CloseStartupPopup();
			}
		}

		private void gpsMission_NewNews(NewNewsEventArgs args)
		{
			ShowScreenAsPopup(new NewsPopup(args.News, gpsMission, resolution), false);
		}

		/// <summary>
		/// Riddle results, the end of a quest and other messages each get their popup; a result
		/// while a location riddle is up is a checkpoint.
		/// </summary>
		private void gpsMission_NewMessage(NewMessageEventArgs args)
		{
			MessageModel message = args.Message;
			switch (message.Type)
			{
				case MessageModel.MessageType.RIDDLE_RESULT:
				case MessageModel.MessageType.RIDDLE_RESULT_FAILED:
					Quest quest = gpsMission.CurrentRiddle;
					bool checkpoint = quest != null && quest.Messages.Count > 0
						&& ((MessageModel)quest.Messages[0]).Type == MessageModel.MessageType.RIDDLE_LOC;
					StopWaiting();
					ShowScreenAsPopup(new RiddleResultPopup(resolution, message,
						message.Type == MessageModel.MessageType.RIDDLE_RESULT_FAILED, checkpoint), false);
					break;
				case MessageModel.MessageType.EOQ:
					ShowScreenAsPopup(new EOQPopup(gpsMission, resolution, message), false);
					break;
				default:
					ShowScreenAsPopup(new NormalPopup(resolution, message), false);
					break;
			}
		}

		/// <summary>
		/// In a quest the riddle takes the place of the mission list, and the status screen shows
		/// the mission.
		/// </summary>
		private void gpsMission_GameModeChanged(GameModeChangedEventArgs args)
		{
			bool inQuest = args.Mode == GameMode.InQuestMode;
			navigationBar.RemoveItem(inQuest ? MissionsTab : RiddleTab);
			navigationBar.AddItem(inQuest ? Tab(RiddleTab, riddleScreen, "tab_missions") : Tab(MissionsTab, missionSelection, "tab_missions"));
			navigationBar.SetIndex(inQuest ? RiddleTab : MissionsTab);
			statusScreen.setGameMode(inQuest);
			statusScreen.SetMissionName(inQuest ? gpsMission.CurrentRiddle.Name : "Not on a mission.");
			if (!inQuest)
			{
				missionSelection.SetLoadingStatus();
				StopWaiting();
			}
		}

		private void gpsMission_ItemPickup(ItemPickupEventArgs args)
		{
			ShowScreenAsPopup(new PickedUpPopup(resolution, args.Gold), false);
		}

		private void gpsMission_NewPhotoTask(NewPhotoTaskEventArgs args)
		{
			if (!photoMode)
			{
				photoMode = true;
				ShowScreenAsPopup(new PhotoRequestPopup(gpsMission, args.WorldObject, resolution), false);
			}
		}

		#endregion

		#region Members the screens call

		/// <summary>The answer is on its way: wait for the result message.</summary>
		public void WaitForRiddleResult()
		{
			StartWaiting();
		}

		/// <summary>The quest is being left: wait until the game is out of it.</summary>
		public void WaitForQuestCancel()
		{
			StartWaiting();
		}

		private void StartWaiting()
		{
			waiting = true;
			Cursor = Cursors.WaitCursor;
		}

		private void StopWaiting()
		{
			if (waiting)
			{
				waiting = false;
				Cursor = Cursors.Default;
			}
		}

		public void OpenWayMarkPopup()
		{
			if (wayMarking == null)
			{
				wayMarking = new WayMarking(gpsMission, false, resolution);
				ShowScreenAsPopup(wayMarking, false);
			}
		}

		public void LeaveWayMarkPopup()
		{
			wayMarking = null;
		}

		/// <summary>
		/// The record key opens way marking with the camera, or the camera of the open one.
		/// </summary>
		private void RecordKeyPressed(int buttonId)
		{
			if (buttonId != (int)KeysHardware.Hardware4)
			{
				return;
			}
			if (wayMarking != null)
			{
				wayMarking.OpenCam();
			}
			else
			{
				wayMarking = new WayMarking(gpsMission, true, resolution);
				ShowScreenAsPopup(wayMarking, false);
			}
		}

		public void LeavePhotoPopupMode()
		{
			photoMode = false;
		}

		/// <summary>Keyboard mode: the soft keyboard covers the status bar.</summary>
		public void ActivateKeyboard()
		{
			statusBar.Visible = false;
		}

		public void DeactivateKeyboard()
		{
			statusBar.Visible = true;
		}

		#endregion

		#region IGPSMissionGUI

		/// <summary>
		/// Called on the interpreter's thread: the replies are handed to the client library on the
		/// UI thread; a reply that could not be parsed (null) is skipped.
		/// </summary>
		public void HandleServerEvents(ServerEventList serverevents)
		{
			if (serverevents != null && IsHandleCreated && !IsDisposed)
			{
				BeginInvoke(new HandleServerEventDelegate(CommandQueueClient.GetConfigurationInstance().HandleServerEvent), new object[] { serverevents });
			}
		}

		private delegate void HandleServerEventDelegate(ServerEventList serverevents);

		/// <summary>Asks for the server address when the configuration has none.</summary>
		public string DoAlphaConfigDialog()
		{
			using (Form dialog = new Form())
			{
				dialog.Text = "GPS Mission";
				dialog.ClientSize = new Size(220, 80);
				dialog.FormBorderStyle = FormBorderStyle.FixedDialog;
				Label label = new Label();
				label.Text = "Server address (http://host:port):";
				label.Bounds = new Rectangle(5, 5, 210, 18);
				TextBox address = new TextBox();
				address.Bounds = new Rectangle(5, 25, 210, 20);
				Button ok = new Button();
				ok.Text = "OK";
				ok.DialogResult = DialogResult.OK;
				ok.Bounds = new Rectangle(140, 50, 75, 24);
				dialog.Controls.AddRange(new Control[] { label, address, ok });
				dialog.AcceptButton = ok;
				dialog.ShowDialog(this);
				return address.Text;
			}
		}

		/// <summary>Shows the message; a fatal error ends the program.</summary>
		public void DoErrorDialog(string message, bool fatal)
		{
			if (InvokeRequired)
			{
				Invoke(new ErrorDialogDelegate(DoErrorDialog), new object[] { message, fatal });
				return;
			}
			MessageBox.Show(this, message, "GPS Mission");
			if (fatal)
			{
				Close();
			}
		}

		private delegate void ErrorDialogDelegate(string message, bool fatal);

		/// <summary>The Testrunner comes up before the game; Run or Skip closes it.</summary>
		public void DoTestrunnerDialog()
		{
			using (QuasaTix.Testrunner testrunner = new QuasaTix.Testrunner())
			{
				testrunner.ShowDialog(this);
			}
		}

		/// <summary>The server does not know the player: the login comes back.</summary>
		public void RedoLogin()
		{
			CloseStartupPopup();
			if (loginPopup != null)
			{
				loginPopup.RedoLogin();
			}
			else
			{
				ShowLoginPopup();
			}
		}

		#endregion
	}
}
