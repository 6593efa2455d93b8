/*
 * Runs a login popup with name and password boxes, and a registration form that adds an email box
 * and a terms button. Text changes in the name box decide whether the Confirm or the Register
 * button is shown, and registration mode fills empty boxes with italic placeholder words. Confirm
 * saves the credentials to the configuration, raises OnLogin and switches to a waiting screen; a
 * successful registration request is sent as an HTTP GET and then goes through the same confirm
 * path. The popup closes itself once both Confirmed and Network are true, whichever becomes true
 * last. Layout and painting come in two resolution variants, and the text boxes are moved up when
 * the soft keyboard covers them.
 */
using System;
using GPSMission;
using System.Windows.Forms;
using ZalleRex;
using System.Drawing;
using AWEClientLibrary;

using SeldeTor;
using System.Resources;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// Flujo
	/// Vamos a Mostrar Dialogo de Login o registro
	/// Si el usuario preciona OK, vamos a enviar la solicitud de autenticación o registro
	/// </summary>
	public class LoginPopup : PopupControl
	{
		/// <summary>
		/// Backing delegate for the OnLogin event; it is raised once per confirm, whether that
		/// comes from the button or from a successful registration.
		/// </summary>
		private OnLoginHandler onLogin;

		/// <summary>
		/// Header images and the others below are loaded by the resolution-specific layout methods;
		/// the paint methods skip any that are still null.
		/// </summary>
		private Bitmap Header;
		private Bitmap HeaderConfirm;
		private Bitmap HeaderWait;
		private Bitmap HeaderRegister;
		private Bitmap Background;
		private Bitmap Legend;
		private Bitmap LegendArrow;
		private Bitmap WaitIcon;

		private TextBox LoginName;
		private TextBox LoginPassword;
		private TextBox Email;
		private PBButton LoginButton;
		private PBButton KeyboardButton;
		private PBButton RegisterButton;
		private PBButton AGBButton;
		private PBButton BackButton;
		private Label Title;
		/// <summary>
		/// Set by a confirm and cleared by RedoLogin; while true, the paint methods draw the
		/// waiting screen instead of the form.
		/// </summary>
		private bool Confirmed;
		/// <summary>
		/// Becomes true once the server status is OK; together with Confirmed it decides when
		/// CheckCloseCondition closes the popup.
		/// </summary>
		private bool Network;
		/// <summary>
		/// While true, the focus handlers manage placeholders and DetermineAndSetMode leaves the
		/// buttons alone.
		/// </summary>
		private bool RegisterMode = false;
		/// <summary>
		/// Registration is refused until the terms button has been pressed; nothing in this class
		/// sets it back to false.
		/// </summary>
		private bool AGBClicked = false;

		private GPSMission.GPSMission gpsMissionObj;

		Resolution resolution;

		/// <summary>
		/// Browser process started by the terms button; registration kills it if it is still
		/// running.
		/// </summary>
		private System.Diagnostics.Process webBrowserProc;

		/// <summary>
		/// Different than in PocketPC because the Popup is higher (menu removed)
		/// </summary>
		private int yDeltaTextboxes;

		/// <summary>
		/// Container created in InitializeComponent and disposed in Dispose when disposing is true.
		/// </summary>
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Add and remove are marked Synchronized, so handlers can be attached or detached from
		/// other threads without racing on the delegate field.
		/// </summary>
		public event OnLoginHandler OnLogin
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add
			{
				onLogin += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove
			{
				onLogin -= value;
			}
		}

		/// <summary>
		/// Builds all controls in code, fills the boxes from saved configuration, picks the Confirm
		/// or Register button, lays everything out and starts watching the server status.
		/// </summary>
		public LoginPopup(GPSMission.GPSMission gpsmission, Resolution res)
		{
			gpsMissionObj = gpsmission;
			this.resolution = res;

			InitializeComponent();

			// Aca instanciamos todo lo que requiere Graficos

			this.SuspendLayout();

			// Aca instanciamos las cajas de texto
			LoginName = new TextBox();
			// The name is loaded before TextChanged is wired, so this assignment does not call
			// DetermineAndSetMode; the explicit call further down does that work.
			LoginName.Text = gpsMissionObj.Configuration.GetConfig(Config.KEY_PLAYER);
			// The name box and the password box share one TextChanged handler, so typing in either
			// re-evaluates which action button is shown.
			LoginName.TextChanged += new EventHandler(LoginPassword_TextChanged);
			LoginName.GotFocus += new EventHandler(LoginName_GotFocus);
			LoginName.LostFocus += new EventHandler(LoginName_LostFocus);
			LoginName.TabIndex = 0;
			LoginName.TabStop = true;

			LoginName.Font = GlobalDrawingObjects.defaultFont;
			this.Controls.Add(LoginName);

			// The password box gets a masking character here; registration mode turns the masking
			// off so its placeholder stays readable.
			LoginPassword = new TextBox();
			LoginPassword.Text = gpsMissionObj.Configuration.GetConfig(Config.KEY_PASSWORD);
			LoginPassword.TextChanged += new EventHandler(LoginPassword_TextChanged);
			LoginPassword.GotFocus += new EventHandler(LoginPassword_GotFocus);
			LoginPassword.LostFocus += new EventHandler(LoginPassword_LostFocus);
			LoginPassword.PasswordChar = '*';
			LoginPassword.TabIndex = 1;
			LoginPassword.TabStop = true;

			LoginPassword.Font = GlobalDrawingObjects.defaultFont;
			this.Controls.Add(LoginPassword);

			// Email is created but not added to Controls; only SwitchToRegistration adds it.
			Email = new TextBox();
			Email.GotFocus += new EventHandler(Email_GotFocus);
			Email.LostFocus += new EventHandler(Email_LostFocus);
			Email.Font = GlobalDrawingObjects.defaultFont;

			// Aca instanciamos los botones
			LoginButton = new PBButton();
			LoginButton.Click += new EventHandler(LoginButton_Click);
			LoginButton.TabIndex = 2;
			LoginButton.TabStop = true;
			this.Controls.Add(LoginButton);

			KeyboardButton = new PBButton();
			KeyboardButton.Click += new EventHandler(KeyboardButton_Click);
			KeyboardButton.TabIndex = 3;
			KeyboardButton.TabStop = true;
			this.Controls.Add(KeyboardButton);

			RegisterButton = new PBButton();
			RegisterButton.Click += new EventHandler(RegisterButton_Click);
			this.Controls.Add(RegisterButton);

			// The terms and back buttons are also kept out of Controls until registration mode is
			// entered.
			AGBButton = new PBButton();
			AGBButton.Click += new EventHandler(AGBButton_Click);

			BackButton = new PBButton();
			BackButton.Click += new EventHandler(BackButton_Click);

			// Chooses between the Confirm and Register buttons from the loaded name before the
			// first layout.
			DetermineAndSetMode();
      
      // Needs additional call, otherwise no-layouting
			Layout(res);
			// Ends the suspended layout so the controls added above are placed in one pass.
			this.ResumeLayout();

			// Subscribing before checking the current status means an OK that arrives between the
			// check and the subscription cannot be lost.
			gpsMissionObj.ServerStatusUpdate += new StatusUpdateEventHandler(gpsMissionObj_ServerStatusUpdate);
			// When the server is already OK the handler is removed again; CheckCloseCondition is
			// not needed here because Confirmed is still false.
			if (gpsMissionObj.ServerStatus.Type == StatusType.OK)
			{
				gpsMissionObj.ServerStatusUpdate -= new StatusUpdateEventHandler(gpsMissionObj_ServerStatusUpdate);

				Network = true;
			}

		}

		/// <summary>
		/// In registration mode an emptied password box gets the italic Password placeholder back;
		/// in login mode the box is left empty.
		/// </summary>
		private void LoginPassword_LostFocus(object sender, EventArgs e)
		{
			if (RegisterMode)
			{
				if (LoginPassword.Text == "")
				{
					LoginPassword.Text = "Password";
					LoginPassword.Font = new Font(LoginPassword.Font.Name, LoginPassword.Font.Size, FontStyle.Italic);
				}
			}
		}

		/// <summary>
		/// Clears the Password placeholder and restores regular style on entry; typed text that
		/// differs from the placeholder is kept.
		/// </summary>
		private void LoginPassword_GotFocus(object sender, EventArgs e)
		{
			if (RegisterMode)
			{
				if (LoginPassword.Text == "Password")
				{
					LoginPassword.Text = "";
					LoginPassword.Font = new Font(LoginPassword.Font.Name, LoginPassword.Font.Size, FontStyle.Regular);
				}
			}
		}

		/// <summary>
		/// Same placeholder rule as the password box, using the word Username.
		/// </summary>
		private void LoginName_LostFocus(object sender, EventArgs e)
		{
			if (RegisterMode)
			{
				if (LoginName.Text == "")
				{
					LoginName.Text = "Username";
					LoginName.Font = new Font(LoginName.Font.Name, LoginName.Font.Size, FontStyle.Italic);
				}
			}
		}

		/// <summary>
		/// Clears the Username placeholder on entry; calling it twice is harmless because the
		/// second call finds an empty box.
		/// </summary>
		private void LoginName_GotFocus(object sender, EventArgs e)
		{
			if (RegisterMode)
			{
				if (LoginName.Text == "Username")
				{
					LoginName.Text = "";
					LoginName.Font = new Font(LoginName.Font.Name, LoginName.Font.Size, FontStyle.Regular);
				}
			}
		}

		/// <summary>
		/// Same placeholder rule for the email box, using the word Email.
		/// </summary>
		private void Email_LostFocus(object sender, EventArgs e)
		{
			if (RegisterMode)
			{
				if (Email.Text == "")
				{
					Email.Text = "Email";
					Email.Font = new Font(Email.Font.Name, Email.Font.Size, FontStyle.Italic);
				}
			}
		}

		/// <summary>
		/// Clears the Email placeholder on entry in registration mode.
		/// </summary>
		private void Email_GotFocus(object sender, EventArgs e)
		{
			if (RegisterMode)
			{
				if (Email.Text == "Email")
				{
					Email.Text = "";
					Email.Font = new Font(Email.Font.Name, Email.Font.Size, FontStyle.Regular);
				}
			}
		}

		/// <summary>
		/// Leaves registration mode, then re-evaluates the buttons explicitly, because if the name
		/// box kept typed text such as bob, no TextChanged fires and the Confirm button would
		/// otherwise not return.
		/// </summary>
		private void BackButton_Click(object sender, EventArgs e)
		{
			SwitchBack();
			DetermineAndSetMode();

			this.Invalidate();
		}

		/// <summary>
		/// Handles text changes in both the name and password boxes and repaints, since the paint
		/// methods show different help text for an empty name.
		/// </summary>
		private void LoginPassword_TextChanged(object sender, EventArgs e)
		{
			DetermineAndSetMode();
			this.Invalidate();
		}

		/// <summary>
		/// Marks the network as available on the first OK status, detaches itself so later updates
		/// are ignored, and closes the popup if the user has already confirmed.
		/// </summary>
		private void gpsMissionObj_ServerStatusUpdate(StatusUpdateEventArgs status)
		{
			if (status.Status.Type == StatusType.OK)
			{
				gpsMissionObj.ServerStatusUpdate -= new StatusUpdateEventHandler(gpsMissionObj_ServerStatusUpdate);

				Network = true;
				CheckCloseCondition();
			}
		}

		/// <summary>
		/// Shows the soft keyboard when the device reports it available, then moves the text boxes
		/// above it.
		/// </summary>
		private void KeyboardButton_Click(object sender, EventArgs e)
		{
			if (SIP.SipStatus() == SIP.SIP_STATUS_AVAILABLE)
			{
				SIP.SipShowIM(SIP.SIPF_ON);
			}
			MoveControls();
		}
    
		/// <summary>
		/// In login mode a name that is null, empty or only spaces shows the Register button and
		/// hides Confirm; any other name does the opposite. Contains checks keep repeated calls
		/// from adding a button twice; in registration mode nothing changes.
		/// </summary>
		public void DetermineAndSetMode()
		{
			if (!RegisterMode)
			{
				if (LoginName.Text == null || LoginName.Text.Trim().Equals(""))
				{
					if (Controls.Contains(LoginButton))
					{
						Controls.Remove(LoginButton);
					}
					if (!Controls.Contains(RegisterButton))
					{
						Controls.Add(RegisterButton);
					}
				}
				else
				{
					if (!Controls.Contains(LoginButton))
					{
						Controls.Add(LoginButton);
					}
					if (Controls.Contains(RegisterButton))
					{
						Controls.Remove(RegisterButton);
					}
				}
			}
		}

		/// <summary>
		/// Resets the popup for another login attempt after a confirm: reloads saved credentials,
		/// clears Confirmed and puts back the controls and Click handlers that LoginButton_Click
		/// removed.
		/// </summary>
		public void RedoLogin()
		{
			this.SuspendLayout();

			LoginName.Text = gpsMissionObj.Configuration.GetConfig(Config.KEY_PLAYER);
			LoginPassword.Text = gpsMissionObj.Configuration.GetConfig(Config.KEY_PASSWORD);
			DetermineAndSetMode();
			Confirmed = false;

			// These controls were removed from Controls during the confirm, so adding them again
			// does not duplicate them.
			this.Controls.Add(LoginName);
			this.Controls.Add(LoginPassword);

			this.Controls.Add(KeyboardButton);
			// Re-attaches the Click handlers that LoginButton_Click detached, so each confirm and
			// redo cycle keeps exactly one handler per button.
			KeyboardButton.Click += new EventHandler(KeyboardButton_Click);
			this.Controls.Add(LoginButton);
			LoginButton.Click += new EventHandler(LoginButton_Click);

			// Needs additional call, otherwise no-layouting
			Layout(this.resolution);
			this.ResumeLayout();
			this.Invalidate();
		}

		/// <summary>
		/// Confirms the entered credentials: hides the soft keyboard, saves name and password,
		/// raises OnLogin, removes the input controls so only the waiting screen remains, and
		/// closes if the network is already up. Registration also calls it with null arguments.
		/// </summary>
		private void LoginButton_Click(object sender, EventArgs e)
		{
			if (SIP.SipStatus() == SIP.SIP_STATUS_AVAILABLE)
			{
				SIP.SipShowIM(SIP.SIPF_OFF);
			}
			// Set before the handlers run so anything they trigger already sees the popup in its
			// confirmed state.
			Confirmed = true;

			gpsMissionObj.Configuration.SetConfig(Config.KEY_PLAYER, LoginName.Text);
			gpsMissionObj.Configuration.SetConfig(Config.KEY_PASSWORD, LoginPassword.Text);
			// Writes the configuration to storage so the credentials are reloaded by the
			// constructor or by RedoLogin next time.
			gpsMissionObj.Configuration.WriteConfiguration();
			if (onLogin != null)
			{
				onLogin();
			}
			this.Controls.Remove(LoginName);
			this.Controls.Remove(LoginPassword);

			this.Controls.Remove(KeyboardButton);
			// Detaching Click here pairs with the re-attach in RedoLogin; without it a redo would
			// leave two handlers and confirm twice per tap.
			KeyboardButton.Click -= new EventHandler(KeyboardButton_Click);
			this.Controls.Remove(LoginButton);
			LoginButton.Click -= new EventHandler(LoginButton_Click);
			this.Invalidate();

			CheckCloseCondition();
		}

		/// <summary>
		/// Records that the terms were opened and starts a browser on the terms page; this flag is
		/// what RegisterButton_Click checks.
		/// </summary>
		private void AGBButton_Click(object sender, EventArgs e)
		{
			AGBClicked = true;
			webBrowserProc = System.Diagnostics.Process.Start("iexplore.exe", "http://www.terms-host.example/tos.htm");
		}

		/// <summary>
		/// Enters registration mode. RegisterMode is set first so the placeholder text written
		/// below fires TextChanged without swapping the buttons.
		/// </summary>
		private void SwitchToRegistration()
		{
			RegisterMode = true;
			if (LoginPassword != null)
			{
				// A null character turns off masking so the Password placeholder is readable;
				// SwitchBack restores the asterisk.
				LoginPassword.PasswordChar = '\0';
			}
			LoginName.Text = "Username";
			LoginName.Font = new Font(LoginName.Font.Name, LoginName.Font.Size, FontStyle.Italic);

			LoginPassword.Text = "Password";
			LoginPassword.Font = new Font(LoginPassword.Font.Name, LoginPassword.Font.Size, FontStyle.Italic);

			if (Email != null)
			{
				Email.Text = "Email";
				Email.Font = new Font(Email.Font.Name, Email.Font.Size, FontStyle.Italic);

				// Email, terms and back buttons are shown only in this mode; SwitchBack removes
				// them again.
				this.Controls.Add(Email);
			}

			if (AGBButton != null)
			{
				this.Controls.Add(AGBButton);
			}
			if (BackButton != null)
			{
				this.Controls.Add(BackButton);
			}
			LoginName.Focus();
			// Called directly so the Username placeholder is cleared even if Focus raises no
			// GotFocus event, for example when the box already had focus.
			LoginName_GotFocus(null, null);
		}

		/// <summary>
		/// Leaves registration mode, restores password masking and regular fonts, blanks any
		/// placeholder still in the name or password box, and removes the registration-only
		/// controls.
		/// </summary>
		private void SwitchBack()
		{
			// Cleared first so the text changes below reach DetermineAndSetMode in login mode and
			// pick the right button.
			RegisterMode = false;

			if (LoginPassword != null)
			{
				LoginPassword.PasswordChar = '*';
				if (LoginPassword.Text == "Password")
				{
					LoginPassword.Text = "";
				}
				LoginPassword.Font = new Font(LoginPassword.Font.Name, LoginPassword.Font.Size, FontStyle.Regular);
			}
			if (LoginName != null)
			{
				if (LoginName.Text == "Username")
				{
					LoginName.Text = "";
				}
				LoginName.Font = new Font(LoginName.Font.Name, LoginName.Font.Size, FontStyle.Regular);
			}
			if (AGBButton != null)
			{
				if (this.Controls.Contains(AGBButton))
				{
					this.Controls.Remove(AGBButton);
				}
			}
			if (BackButton != null)
			{
				if (this.Controls.Contains(BackButton))
				{
					this.Controls.Remove(BackButton);
				}
			}
			if (Email != null)
			{
				if (this.Controls.Contains(Email))
				{
					this.Controls.Remove(Email);
				}
			}
		}


		/// <summary>
		/// The first press enters registration mode; a press while already in that mode submits the
		/// registration, but only after the terms button has been used.
		/// </summary>
		private void RegisterButton_Click(object sender, EventArgs e)
		{
			if (!RegisterMode)
			{
				SwitchToRegistration();
				this.Invalidate();
			}
			else
			{
				if (AGBClicked)
				{
					/// BEGIN OBFUSCATION FOR ANTICHEATING TECHNIQUES
					if (webBrowserProc != null)
					{
						// A browser still open on the terms page is killed before the request.
						if (!webBrowserProc.HasExited)
						{
							webBrowserProc.Kill();
							webBrowserProc.Dispose();
							webBrowserProc = null;
						}
					}
					// The Email placeholder counts as no email, so it is blanked and the email
					// parameter is left out below.
					if (Email.Text == "Email")
					{
						Email.Text = "";
					}

					// Key characters are cycled by index, like the name characters, in the loop
					// below.
					char[] xorarray = "XOR_KEY_PLACEHOLDER".ToCharArray();

					char[] playerchars = LoginName.Text.ToCharArray();

					// The promotional code comes from the options resource; if that resource is
					// missing, the exception is swallowed and the code stays empty, so the loop
					// below does not run.
					System.Resources.ResourceManager ressources = new ResourceManager("GPSMissionWM5PPC.options", this.GetType().Assembly);
					string hiddencode = "";
					try
					{
						if (ressources != null)
						{
							hiddencode = ressources.GetString("promocode");
						}
					}
					catch (MissingManifestResourceException)
					{
					}
					char[] promocodechars = hiddencode.ToCharArray();

					// obfuscating
					byte[] encrypted = new byte[promocodechars.Length];
					// Each code character is XORed with the name character at the same index
					// modulo the name length, then with the key character at the same index modulo
					// the key length, and kept as one byte. For a name of length 2, index 2 uses
					// the first name character again.
					for (int i = 0; i < promocodechars.Length; i++)
					{
						encrypted[i] = (byte)(promocodechars[i] ^ playerchars[i % playerchars.Length]);
						encrypted[i] = (byte)(encrypted[i] ^ xorarray[i % xorarray.Length]);
					}
					/// END OBFUSCATION FOR ANTICHEATING TECHNIQUES
					string obfuscatedcode = System.Convert.ToBase64String(encrypted);


					// The server base address comes from the configuration singleton, and every
					// parameter value is URL-encoded before it is appended.
					string ipAddress = Config.GetInstance().GetConfig(Config.KEY_IP);

					String Str = "";
					if (Email.Text != "")
					{
						// With an email the request carries username, email, the password twice as
						// password and password2, accept=1, the encoded code and a client referrer
						// string.
						Str = ipAddress + "/gps-mission/eregister.do?username=" + URLEncoder.URLEncode(LoginName.Text) + "&email=" + URLEncoder.URLEncode(Email.Text) + "&password=" + URLEncoder.URLEncode(LoginPassword.Text) + "&password2=" + URLEncoder.URLEncode(LoginPassword.Text) + "&accept=1" + "&promoCode=" + URLEncoder.URLEncode(obfuscatedcode) + "&referrer=" + URLEncoder.URLEncode(gpsMissionObj.GetSmallClientString());
					}
					else
					{
						// Same request without the email parameter.
						Str = ipAddress + "/gps-mission/eregister.do?username=" + URLEncoder.URLEncode(LoginName.Text) + "&password=" + URLEncoder.URLEncode(LoginPassword.Text) + "&password2=" + URLEncoder.URLEncode(LoginPassword.Text) + "&accept=1" + "&promoCode=" + URLEncoder.URLEncode(obfuscatedcode) + "&referrer=" + URLEncoder.URLEncode(gpsMissionObj.GetSmallClientString());
					}

					System.Net.WebRequest Request = System.Net.WebRequest.Create(Str);
					// Timeout is in milliseconds, so the request gives up after 20 seconds.
					Request.Timeout = 20000;

					// The wait cursor stays up while the blocking request runs on the UI thread.
					Cursor.Current = Cursors.WaitCursor;

					string response = "";
					try
					{
						using (System.Net.WebResponse Response = Request.GetResponse())
						{
							// The response body is read as ASCII and trimmed, so surrounding
							// whitespace or line breaks do not stop an exact OK from matching.
							System.IO.StreamReader st = new System.IO.StreamReader(Response.GetResponseStream(), System.Text.Encoding.ASCII);
							response = st.ReadToEnd();

							response = response.Trim();
						}
					}
					catch (Exception ex)
					{
						// Any failure becomes an error text, so the dialog below shows it instead
						// of the exception leaving the handler.
						response = "An error occured during registering: " + ex.Message;
					}
					Cursor.Current = Cursors.Default;
					// Only the exact word OK counts as success; any other server reply is shown as
					// an error on the parent form.
					if (!response.Equals("OK"))
					{
						((MainForm)Parent).DoErrorDialog(response, false);
					}
					else
					{
						// On success the registration controls are removed before the shared
						// confirm path runs.
						if (this.Controls.Contains(AGBButton))
						{
							this.Controls.Remove(AGBButton);
						}
						if (this.Controls.Contains(RegisterButton))
						{
							this.Controls.Remove(RegisterButton);
						}
						if (this.Controls.Contains(BackButton))
						{
							this.Controls.Remove(BackButton);
						}
						if (this.Controls.Contains(Email))
						{
							this.Controls.Remove(Email);
						}

						// Reuses the confirm path, so the new credentials are saved, OnLogin is
						// raised and the waiting screen appears.
						LoginButton_Click(null, null);
					}
				}
				else
				{
					((MainForm)Parent).DoErrorDialog("You have to read the Terms and Conditions before registering. Please click the ToS Button.", false);
				}
			}
		}



		/// <summary>
		/// Closes only when both conditions hold; it is called from the confirm path and from the
		/// server status handler, so whichever event comes second triggers the close.
		/// </summary>
		private void CheckCloseCondition()
		{
			if (Confirmed && Network)
			{
				OnClose();
			}
		}

		public override void RefreshMedia()
		{
      
		}


		/// <summary>
		/// Layout for 240x320: loads the images, sizes the text boxes and places them either above
		/// the soft keyboard or at their default spots, then places the buttons.
		/// </summary>
		protected override void Layout_240x320()
		{
			Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.nav_back_240x320.png");
			HeaderConfirm = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.confirm_header.png");
			HeaderWait = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.contacting_header.png");
			HeaderRegister = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.register_header.png");
			Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.screen_back_240x320.png");
			Legend = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.legend_back.png");
			LegendArrow = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.legend_arrow.png");
			WaitIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.wait_icon.png");

			// Text boxes sizes differ from device to device
			LoginName.Size = new System.Drawing.Size(193, 21);
			// All three boxes share one size so the stacking arithmetic in MoveControls and
			// DrawTextBoxDown holds for each of them.
			LoginPassword.Size = new System.Drawing.Size(193, 21);
			Email.Size = new System.Drawing.Size(193, 21);

			// Different between pda and wm5ppc because of menu
			yDeltaTextboxes = 32;

			// Move controls up if SIP is visible    
			if (( SIP.GetSipInfo().fdwFlags & SIP.SIPF_ON) != 0)
			{
				// yDeltaTextboxes is set just above and is used here, so that assignment must stay
				// before this branch.
				MoveControls();
			}
				// Draw controls at default position
			else
			{
				DrawTextBoxDown_240x320();
			}

			KeyboardButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.keyboard_button_small_240x320.png");
			KeyboardButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.keyboard_button_small_pressed_240x320.png");
			// Keyboard and Confirm share the bottom row, while Back and terms sit one row higher
			// at y 255.
			KeyboardButton.Location = new System.Drawing.Point(3, 276);
			KeyboardButton.Size = new System.Drawing.Size(116, 20);

			BackButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_small_240x320.png");
			BackButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.back_button_small_pressed_240x320.png");
			BackButton.Location = new System.Drawing.Point(3, 255);
			BackButton.Size = new System.Drawing.Size(116, 20);

			AGBButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.agb_button.png");
			AGBButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.agb_button_pressed.png");
			AGBButton.Location = new System.Drawing.Point(120, 255);
			AGBButton.Size = new System.Drawing.Size(116, 20);

			LoginButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.confirm_button.png");
      LoginButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.confirm_button_pressed.png");
			// Confirm and Register share the same spot; DetermineAndSetMode keeps only one of them
			// in Controls at a time.
			LoginButton.Location = new System.Drawing.Point(120, 276);
			LoginButton.Size = new System.Drawing.Size(116, 20);

			RegisterButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.register_button.png");
      RegisterButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_240x320.register_button_pressed.png");
			RegisterButton.Location = new System.Drawing.Point(120, 276);
			RegisterButton.Size = new System.Drawing.Size(116, 20);
		}

		/// <summary>
		/// Layout for 480x640: the same steps as the 240x320 variant with roughly doubled sizes and
		/// a 60-pixel spacing between boxes.
		/// </summary>
		protected override void Layout_480x640()
		{
			Header = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.nav_back_480x640.png");
			HeaderConfirm = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.confirm_header.png");
			HeaderWait = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.contacting_header.png");
			HeaderRegister = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.register_header.png");
			Background = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.screen_back_480x640.png");
			Legend = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.legend_back.png");
			LegendArrow = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.legend_arrow.png");
			WaitIcon = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.wait_icon.png");

			// Text boxes sizes differ from device to device
			LoginName.Size = new System.Drawing.Size(390, 40);
			LoginPassword.Size = new System.Drawing.Size(390, 40);
			Email.Size = new System.Drawing.Size(390, 40);
			
			// Different between pda and wm5ppc because of menu
			yDeltaTextboxes = 60;
      
			// Move controls up if SIP is visible    
			if (( SIP.GetSipInfo().fdwFlags & SIP.SIPF_ON) != 0)
			{
				// yDeltaTextboxes must already be 60 here because both branches compute box
				// positions from it.
				MoveControls();
			}
				// Draw controls at default position
			else
			{
				DrawTextBoxDown_480x640();
			}
      
      // Bottom row at y 555 holds Keyboard and Confirm; the row at y 514 holds Back and terms.
      KeyboardButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.keyboard_button_small_480x640.png");
      KeyboardButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.keyboard_button_small_pressed_480x640.png");
      KeyboardButton.Location = new System.Drawing.Point(7, 555);
      KeyboardButton.Size = new System.Drawing.Size(232, 40);
      
      AGBButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.agb_button.png");
      AGBButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.agb_button_pressed.png");
      AGBButton.Location = new System.Drawing.Point(241, 514);
      AGBButton.Size = new System.Drawing.Size(232, 40);
      
      BackButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_small_480x640.png");
      BackButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.back_button_small_pressed_480x640.png");
      BackButton.Location = new System.Drawing.Point(7, 514);
      BackButton.Size = new System.Drawing.Size(232, 40);
      
      LoginButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.confirm_button.png");
      LoginButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.confirm_button_pressed.png");
      LoginButton.Location = new System.Drawing.Point(241, 555);
      LoginButton.Size = new System.Drawing.Size(232, 40);
      
      RegisterButton.DefaultImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.register_button.png");
      RegisterButton.PressedImage = ResourceHelper.LoadBitmapResource("GPSMissionWM5PPC.Graphics_480x640.register_button_pressed.png");
      // Shares its location with the Confirm button; only one of the two is in Controls at a time.
      RegisterButton.Location = new System.Drawing.Point(241, 555);
      RegisterButton.Size = new System.Drawing.Size(232, 40);

		}
		
    /// <summary>
    /// Resets the text boxes for the given resolution; any other resolution leaves them where they
    /// are.
    /// </summary>
    protected void DrawTextBoxDown(Resolution res)
    {
      if (res == Resolution.WIDTH_240_HEIGHT_320) DrawTextBoxDown_240x320();
      if (res == Resolution.WIDTH_480_HEIGHT_640) DrawTextBoxDown_480x640();
    }
    
    /// <summary>
    /// Stacks the boxes at the default spots: with a spacing of 32 the name, password and email
    /// boxes start at y 89, 121 and 153.
    /// </summary>
    protected void DrawTextBoxDown_240x320()
    {
			LoginName.Location = new System.Drawing.Point(23, 89);
			LoginPassword.Location = new System.Drawing.Point(23, 89 + yDeltaTextboxes);
			Email.Location = new System.Drawing.Point(23, 89 + 2*yDeltaTextboxes);
    }
    
    /// <summary>
    /// With a spacing of 60 the boxes start at y 172, 232 and 292.
    /// </summary>
    protected void DrawTextBoxDown_480x640()
    {
			LoginName.Location = new System.Drawing.Point(45, 172);
			LoginPassword.Location = new System.Drawing.Point(45, 172 + yDeltaTextboxes);
			Email.Location = new System.Drawing.Point(45, 172 + 2 * yDeltaTextboxes);
    }
    
    /// <summary>
    /// Moves the boxes only when the bottom of the password box lies below the top of the keyboard.
    /// The lowest slot ends exactly at the keyboard top and the others stack upward by the spacing;
    /// for example, a keyboard top of 130 with height 21 and spacing 32 gives y 109, 77 and 45.
    /// </summary>
    private void MoveControls()
		{
			SIP.SIP_INFO info = SIP.GetSipInfo();
			// Move current controls up to show keyboard    
			if (LoginPassword.Location.Y + LoginPassword.Size.Height > info.rcSipRect.Top)
			{
				// The three new values are assigned so that Email takes the lowest slot, the
				// password box the middle one and the name box the top one.
				int newLoginPasswordY = info.rcSipRect.Top - LoginPassword.Size.Height;
				int newLoginNameY = newLoginPasswordY - yDeltaTextboxes;
        int newEmailY = newLoginNameY - yDeltaTextboxes;
				LoginName.Location = new Point(LoginName.Location.X, newEmailY);
        LoginPassword.Location = new Point(LoginPassword.Location.X, newLoginNameY);
				Email.Location = new Point(Email.Location.X, newLoginPasswordY); 
			}
			// Repaints in every case, even when nothing moved.
			this.Invalidate();
		}

    protected override void OnPaintBackground(PaintEventArgs e)
		{
			// Don't call OnPaintBackground Event. This would erase the customised background of this window, because it paints the Forms Background Color
		}

		/// <summary>
		/// Every paint puts focus back on the name box if none of the three boxes has it, then
		/// draws the variant for the current resolution; other resolutions draw nothing.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
			if (!LoginName.Focused && !LoginPassword.Focused && !this.Email.Focused)
			{
				LoginName.Capture = true;
				LoginName.Focus();
			}

			if (resolution == Resolution.WIDTH_480_HEIGHT_640)
			{
	      Paint_480x640(e);
			}
			if (resolution == Resolution.WIDTH_240_HEIGHT_320)
			{
	
				Paint_240x320(e);
			}

		}
    
		/// <summary>
		/// Paints the 240x320 screen in layers: navigation header, a sub-header chosen by state,
		/// the background and then text for the waiting, login or registration view. While the
		/// keyboard is hidden each paint also resets the boxes to their default spots, undoing
		/// MoveControls.
		/// </summary>
		protected void Paint_240x320(PaintEventArgs e)
		{
			// Draw controls at default position
			if (( SIP.GetSipInfo().fdwFlags & SIP.SIPF_ON) == 0 && this.LoginPassword != null && this.LoginName != null)
			{
				DrawTextBoxDown_240x320();
			}
      
			if (this.Header != null) e.Graphics.DrawImage(this.Header, 0, 0);
			// Sub-header choice: waiting when confirmed, otherwise the confirm or register header
			// depending on RegisterMode.
			if (this.Confirmed)
			{
				if (HeaderWait != null) e.Graphics.DrawImage(HeaderWait, 0, 32);
			}
			else
			{
				if (!this.RegisterMode)
				{
					if (this.HeaderConfirm != null) e.Graphics.DrawImage(HeaderConfirm, 0, 32);
				}
				else
				{
					if (this.HeaderRegister != null) e.Graphics.DrawImage(HeaderRegister, 0, 32);
				}
			}
      
      
			if (this.Background != null) e.Graphics.DrawImage(this.Background, 0, 59);


			if (this.WaitIcon != null && this.Confirmed)
			{
				e.Graphics.DrawImage(this.WaitIcon, 73, 73);
			}

			if (this.Confirmed)
			{
				// Vertical text positions are written as 30 plus an offset, so this separator lies
				// at y 187.
				e.Graphics.DrawLine(new Pen(Color.FromArgb(0x68, 0x68, 0x68)), 24, 30 + (152 + 5), 240 - 24 - 2, 30 + (152 + 5));
				e.Graphics.DrawString("This should take no longer than", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (158 + 5));
				e.Graphics.DrawString("half a minute.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (174 + 5));

			}
			else
			{
				if (!this.RegisterMode)
				{
					e.Graphics.DrawLine(new Pen(Color.FromArgb(0x68, 0x68, 0x68)), 24, 30 + (112 + 5), 240 - 24 - 2, 30 + (112 + 5));
					e.Graphics.DrawString("My Username & Password", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 25, 30 + (33 + 5));
					// The same empty-name test as DetermineAndSetMode, so the help text matches
					// the button on screen.
					if (LoginName.Text == null || LoginName.Text.Trim().Equals(""))
					{
						e.Graphics.DrawString("If you do not have a username", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (118 + 5));
						e.Graphics.DrawString("and a password you need to", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (134 + 5));
						e.Graphics.DrawString("register before login.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (150 + 5));
					}
					else
					{
						e.Graphics.DrawString("To press confirm you must read", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (118 + 5));
						e.Graphics.DrawString("the terms & conditions on", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (134 + 5));
						e.Graphics.DrawString("www.terms-host.example/tos.htm", GlobalDrawingObjects.defaultFontUnderline, GlobalDrawingObjects.textBrush, 25, 30 + (150 + 5));
						e.Graphics.DrawString("and agree with them", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (166 + 5));
					}
				}
				else
				{
					e.Graphics.DrawLine(new Pen(Color.FromArgb(0x68, 0x68, 0x68)), 24, 30 + (144 + 5), 240 - 24 - 2, 30 + (144 + 5));
					e.Graphics.DrawString("My Username & Password", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 25, 30 + (33 + 5));
					e.Graphics.DrawString("To register you must accept", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (150 + 5));
					e.Graphics.DrawString("the terms & conditions.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 25, 30 + (166 + 5));
				}
			}

			// While waiting, a legend at the bottom points to the network status indicator.
			if (this.Confirmed)
			{
				if (Legend != null) e.Graphics.DrawImage(Legend, 0, 30 + 222);
				if (LegendArrow != null) e.Graphics.DrawImage(LegendArrow, 8, 30 + 259);
				e.Graphics.DrawString("Your Device is trying to get a Network Connection", GlobalDrawingObjects.fontSmall, GlobalDrawingObjects.blackBrush, 10, 30 + 229);
				e.Graphics.DrawString("This is the Network Status Indicator", GlobalDrawingObjects.fontSmallBold, GlobalDrawingObjects.blackBrush, 10, 30 + 246);

			}
		}

		/// <summary>
		/// The 480x640 counterpart of Paint_240x320 with the same layers and state choices at
		/// larger coordinates, and the same reset of the boxes while the keyboard is hidden.
		/// </summary>
		protected void Paint_480x640(PaintEventArgs e)
		{
			if (( SIP.GetSipInfo().fdwFlags & SIP.SIPF_ON) == 0)
			{
				DrawTextBoxDown_480x640();
			}
			if (Header != null) e.Graphics.DrawImage(Header, 0, 0);
			if (this.Confirmed)
			{
				if (HeaderWait != null) e.Graphics.DrawImage(HeaderWait, 0, 65);
			}
			else
			{
				if (!RegisterMode)
				{
					if (HeaderConfirm != null) e.Graphics.DrawImage(HeaderConfirm, 0, 65);
				}
				else
				{
					if (HeaderRegister != null) e.Graphics.DrawImage(HeaderRegister, 0, 65);
				}
			}
      
			if (Background != null) e.Graphics.DrawImage(Background, 0, 114);
	
			if (WaitIcon != null && this.Confirmed)
			{
				e.Graphics.DrawImage(WaitIcon, 147, 142);
			}

			if (this.Confirmed)
			{
				// The separator in the waiting view sits at y 372, and the two text lines sit
				// under it.
				e.Graphics.DrawLine(new Pen(Color.FromArgb(0x68, 0x68, 0x68)), 45, 312 + 60, 480 - 45 - 1, 312 + 60);
				e.Graphics.DrawString("This should take no longer than", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 324 + 60);
				e.Graphics.DrawString("half a minute.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 356 + 60);

			}
			else
			{
				if (!RegisterMode)
				{
					e.Graphics.DrawLine(new Pen(Color.FromArgb(0x68, 0x68, 0x68)), 45, 212 + 80, 480 - 45 - 1, 212 + 80);
					e.Graphics.DrawString("My Username & Password", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 46, 73 + 60);
					// Chooses between the register hint and the terms hint by the same empty-name
					// test the buttons use.
					if (LoginName.Text == null || LoginName.Text.Trim().Equals(""))
					{
						e.Graphics.DrawString("If you do not have a username", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 224 + 80);
						e.Graphics.DrawString("and a password you need to", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 256 + 80);
						e.Graphics.DrawString("register before login.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 288 + 80);
					}
					else
					{
						e.Graphics.DrawString("To press confirm you must read", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 224 + 80);
						e.Graphics.DrawString("the terms & conditions on", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 256 + 80);
						e.Graphics.DrawString("www.terms-host.example/tos.htm", GlobalDrawingObjects.defaultFontUnderline, GlobalDrawingObjects.textBrush, 44, 288 + 80);
						e.Graphics.DrawString("and agree with them", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 320 + 80);
					}
				}
        else
				{
					e.Graphics.DrawLine(new Pen(Color.FromArgb(0x68, 0x68, 0x68)), 45, 272 + 80, 480 - 45 - 1, 272 + 80);
					e.Graphics.DrawString("My Username & Password", GlobalDrawingObjects.defaultFontBold, GlobalDrawingObjects.textBrush, 46, 73 + 60);
					e.Graphics.DrawString("To register you must accept", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 284 + 80);
					e.Graphics.DrawString("the terms & conditions.", GlobalDrawingObjects.defaultFont, GlobalDrawingObjects.textBrush, 44, 316 + 80);
				}
			}

      
			// The legend block fills the lower part of the screen only while waiting for the
			// network.
			if (this.Confirmed)
			{
				if (Legend != null) e.Graphics.DrawImage(Legend, 5, 505);
				if (LegendArrow != null) e.Graphics.DrawImage(LegendArrow, 15, 579);
				e.Graphics.DrawString("Your Device is trying to get a Network Connection", GlobalDrawingObjects.fontSmall, GlobalDrawingObjects.blackBrush, 20, 518);
				e.Graphics.DrawString("This is the Network Status Indicator", GlobalDrawingObjects.fontSmallBold, GlobalDrawingObjects.blackBrush, 20, 552);
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// The designer container is disposed only on an explicit dispose; the control cleanup
			// below runs on both paths.
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			// Each text box has its handlers detached before it is disposed, and each field is set
			// to null, so a second Dispose call skips the block.
			if (this.LoginName != null)
			{ LoginName.TextChanged -= new EventHandler(LoginPassword_TextChanged);
				LoginName.GotFocus -= new EventHandler(LoginName_GotFocus);
				LoginName.LostFocus -= new EventHandler(LoginName_LostFocus);
				LoginName.Dispose();
				LoginName = null;
			}

			if (this.LoginPassword != null)
			{ LoginPassword.TextChanged -= new EventHandler(LoginPassword_TextChanged);
				LoginPassword.GotFocus -= new EventHandler(LoginPassword_GotFocus);
				LoginPassword.LostFocus -= new EventHandler(LoginPassword_LostFocus);
				LoginPassword.Dispose();
				LoginPassword = null;
			}
			if (this.Email != null)
			{
				Email.GotFocus -= new EventHandler(Email_GotFocus);
				Email.LostFocus -= new EventHandler(Email_LostFocus);
				Email.Dispose();
				Email = null;
			}
			// The buttons are disposed and set to null in the same way.
			if (this.KeyboardButton != null)
			{
				KeyboardButton.Dispose();
				KeyboardButton = null;
			}

			if (this.LoginButton != null)
			{
				LoginButton.Dispose();
				LoginButton = null;
			}
			if (this.RegisterButton != null)
			{
				RegisterButton.Dispose();
				RegisterButton = null;
			}
			if (this.BackButton != null)
			{
				BackButton.Dispose();
				BackButton = null;
			}
			// The base class dispose runs last, after the fields have been cleared.
			base.Dispose(disposing);
		}
    
		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
		}

		#endregion
	}
}
