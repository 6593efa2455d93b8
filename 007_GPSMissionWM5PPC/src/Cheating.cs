/*
 * A popup of buttons that each hand one fixed pair of coordinate strings to CheatingSetPosition on
 * the GPSMission object given to the constructor. The constructor stores that object, builds every
 * button, wires its Click handler and colours, and then calls Layout with the given resolution.
 * The two layout overrides place the same buttons in two columns at fixed pixel positions, and the
 * larger layout is the smaller one with every number doubled. Apart from the position buttons, one
 * button clears the stored player name and writes the configuration, and another closes the popup
 * through OnClose.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SeldeTor;
using ZalleRex;

namespace GPSMissionWM5PPC
{
    public sealed class Cheating : PopupControl
    {
        /// <summary>
        /// Never assigned anywhere in this class, so the null check in Dispose decides whether
        /// anything besides the base class is disposed.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private Button BuroPositionButton;
        private Button KronenplatzPositionButton;
        private Button BarcelonaPositionButton;
        private Button BandoPositionButton;
        private Button KapPositionButton;
        private Button CheckInPositionButton;
        private Button MuseumPositionButton;
        private Button MathebauPositionButton;
        private Button SchlossPositionButton;
        private Button JoernPositionButton;
        private Button PyramidePositionButton;
        private Button EichePositionButton;
        private Button SantaMariaPositionButton;
        private Button StadiumPositionButton;
        private Button GSMWorldPositionButton;
        private Button HotelPositionButton;
        private Button RamblaPositionButton;
        private Button CloseButton;
        private Button ResetUserButton;
        private Button ErsingenPositionButton;
        /// <summary>
        /// The one object every position handler talks to; set before anything else in the
        /// constructor, so no handler can run while it is still null.
        /// </summary>
        private GPSMission.GPSMission GPSMissionObj;

        protected override void Dispose(bool disposing)
        {
            // Both conditions are needed: disposing is false on a finaliser path, where managed
            // children must not be touched, and components may be null because nothing here
            // creates it.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Only sets the control name inside a suspend/resume pair; all real controls are created
        /// by the constructor after this call returns.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.Name="Cheating";
            this.ResumeLayout(false);
        }


		/// <summary>
		/// Constructor sets all necessary parameter.
		/// </summary>
        public Cheating(GPSMission.GPSMission gpsmission, Resolution res)
        {
            // Stored first so the field is ready before any button exists that could call into it.
            GPSMissionObj = gpsmission;
            InitializeComponent();
            // Layout stays suspended while the buttons are added and positioned, and is resumed
            // only after Layout(res) has placed them all, so the popup lays itself out once
            // instead of after every Controls.Add.
            this.SuspendLayout();

            // The popup and each themed button take their colours from the same
            // GlobalDrawingObjects values, so they match the rest of the application's drawing.
            BackColor = GlobalDrawingObjects.BackgroundColor;
            ForeColor = GlobalDrawingObjects.TextColor;
            // Every position button follows the same four steps: create it, set its caption,
            // attach its own Click handler, then add it to Controls; a button that is created but
            // not added would never appear or receive clicks.
            BuroPositionButton = new Button();
            BuroPositionButton.Text = "Buero";
            BuroPositionButton.Click += new System.EventHandler(BuroPositionButton_Click);
            BuroPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            BuroPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(BuroPositionButton);

            KronenplatzPositionButton = new Button();
            KronenplatzPositionButton.Text = "Kronenplatz";
            KronenplatzPositionButton.Click += new System.EventHandler(KronenplatzPositionButton_Click);
            KronenplatzPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            KronenplatzPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(KronenplatzPositionButton);

            BarcelonaPositionButton = new Button();
            BarcelonaPositionButton.Text = "Barcelona";
            BarcelonaPositionButton.Click += new System.EventHandler(BarcelonaPositionButton_Click);
            BarcelonaPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            BarcelonaPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(BarcelonaPositionButton);

            BandoPositionButton = new Button();
            BandoPositionButton.Text = "Bando";
            BandoPositionButton.Click += new System.EventHandler(BandoPositionButton_Click);
            BandoPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            BandoPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(BandoPositionButton);

            KapPositionButton = new Button();
            KapPositionButton.Text = "Kap";
            KapPositionButton.Click += new System.EventHandler(KapPositionButton_Click);
            KapPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            KapPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(KapPositionButton);

            CheckInPositionButton = new Button();
            CheckInPositionButton.Text = "Check in";
            CheckInPositionButton.Click += new System.EventHandler(CheckInPositionButton_Click);
            CheckInPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            CheckInPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(CheckInPositionButton);

            MuseumPositionButton = new Button();
            MuseumPositionButton.Text = "Museum";
            MuseumPositionButton.Click += new System.EventHandler(MuseumPositionButton_Click);
            MuseumPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            MuseumPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(MuseumPositionButton);

            MathebauPositionButton = new Button();
            MathebauPositionButton.Text = "Mathebau";
            MathebauPositionButton.Click += new System.EventHandler(MathebauPositionButton_Click);
            MathebauPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            MathebauPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(MathebauPositionButton);

            SchlossPositionButton = new Button();
            SchlossPositionButton.Text = "Schloss";
            SchlossPositionButton.Click += new System.EventHandler(SchlossPositionButton_Click);
            SchlossPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            SchlossPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(SchlossPositionButton);

            // The field name and the caption differ; the handler wired here is
            // JoernPositionButton_Click, whatever the caption reads.
            JoernPositionButton = new Button();
            JoernPositionButton.Text = "Max";
            JoernPositionButton.Click += new System.EventHandler(JoernPositionButton_Click);
            JoernPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            JoernPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(JoernPositionButton);

            PyramidePositionButton = new Button();
            PyramidePositionButton.Text = "Pyramide";
            PyramidePositionButton.Click += new System.EventHandler(PyramidePositionButton_Click);
            PyramidePositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            PyramidePositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(PyramidePositionButton);

            EichePositionButton = new Button();
            EichePositionButton.Text = "Eiche";
            EichePositionButton.Click += new System.EventHandler(EichePositionButton_Click);
            EichePositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            EichePositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(EichePositionButton);

            SantaMariaPositionButton = new Button();
            SantaMariaPositionButton.Text = "Sagrata Familia";
            SantaMariaPositionButton.Click += new System.EventHandler(SantaMariaPositionButton_Click);
            SantaMariaPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            SantaMariaPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(SantaMariaPositionButton);

            StadiumPositionButton = new Button();
            StadiumPositionButton.Text = "Soccer Stadium";
            StadiumPositionButton.Click += new System.EventHandler(StadiumPositionButton_Click);
            StadiumPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            StadiumPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(StadiumPositionButton);

            GSMWorldPositionButton = new Button();
            GSMWorldPositionButton.Text = "GSM World";
            GSMWorldPositionButton.Click += new System.EventHandler(GSMWorldPositionButton_Click);
            GSMWorldPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            GSMWorldPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(GSMWorldPositionButton);

            HotelPositionButton = new Button();
            HotelPositionButton.Text = "Hotel";
            HotelPositionButton.Click += new System.EventHandler(HotelPositionButton_Click);
            HotelPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            HotelPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(HotelPositionButton);

            RamblaPositionButton = new Button();
            RamblaPositionButton.Text = "Rambla";
            RamblaPositionButton.Click += new System.EventHandler(RamblaPositionButton_Click);
            RamblaPositionButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            RamblaPositionButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(RamblaPositionButton);

            // This button is added without the BackColor and ForeColor assignments the other
            // buttons get.
            ErsingenPositionButton = new Button();
            ErsingenPositionButton.Text = "Ersingen";
            ErsingenPositionButton.Click += new System.EventHandler(ErsingenPositionButton_Click);
            Controls.Add(ErsingenPositionButton);

            // Caption and handler name differ: this button does not switch users itself, it only
            // empties the stored player name (see ResetUserButton_Click).
            ResetUserButton = new Button();
            ResetUserButton.Text = "Change User";
            ResetUserButton.Click += new System.EventHandler(ResetUserButton_Click);
            ResetUserButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            ResetUserButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(ResetUserButton);

            CloseButton = new Button();
            CloseButton.Text = "Close";
            CloseButton.Click += new System.EventHandler(CloseButton_Click);
            CloseButton.BackColor = GlobalDrawingObjects.BackgroundColor;
            CloseButton.ForeColor = GlobalDrawingObjects.TextColor;
            Controls.Add(CloseButton);

            // Must come after every button has been created, because both layout overrides set
            // Location and Size on each button field and would throw on a field that is still
            // null.
            Layout(res);
            this.ResumeLayout();
        }

        /// <summary>
        /// Like the other position handlers, each click builds a new TemporaryPosition from two
        /// literal strings; clicking the same button twice sends the same position again.
        /// </summary>
        private void ErsingenPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.6450", "48.9350"));
        }

        private void CloseButton_Click(object sender, EventArgs e)
        {
			// Closing is delegated to the base class's OnClose; this popup keeps no state of its
			// own that needs resetting first.
			OnClose();
        }

        /// <summary>
        /// Fixed pixel layout for the smaller screen: two columns 100 pixels wide at x=10 and
        /// x=120, rows every 20 pixels with 15-pixel-high buttons, which leaves a 5-pixel gap
        /// between them.
        /// </summary>
        protected override void Layout_240x320()
        {
            // Left column runs down from y=10 in steps of 20, so its ten buttons end at y=190, and
            // the last one's bottom edge is at 205.
            BuroPositionButton.Location= new Point(10,10);
            BuroPositionButton.Size= new Size(100, 15);

            KronenplatzPositionButton.Location= new Point(10, 30);
            KronenplatzPositionButton.Size= new Size(100, 15);

            BarcelonaPositionButton.Location = new Point(10, 50);
            BarcelonaPositionButton.Size = new Size(100, 15);

            BandoPositionButton.Location = new Point(10, 70);
            BandoPositionButton.Size = new Size(100, 15);

            KapPositionButton.Location = new Point(10, 90);
            KapPositionButton.Size = new Size(100, 15);

            CheckInPositionButton.Location = new Point(10, 110);
            CheckInPositionButton.Size = new Size(100, 15);

            MuseumPositionButton.Location = new Point(10, 130);
            MuseumPositionButton.Size = new Size(100, 15);

            MathebauPositionButton.Location = new Point(10, 150);
            MathebauPositionButton.Size = new Size(100, 15);

            SchlossPositionButton.Location = new Point(10, 170);
            SchlossPositionButton.Size = new Size(100, 15);

            JoernPositionButton.Location = new Point(10, 190);
            JoernPositionButton.Size = new Size(100, 15);

            // Right column uses the same row spacing starting again at y=10; its eight buttons end
            // at y=150, which stays clear of the two bottom buttons placed in the left column.
            PyramidePositionButton.Location = new Point(120, 10);
            PyramidePositionButton.Size = new Size(100, 15);

            EichePositionButton.Location = new Point(120, 30);
            EichePositionButton.Size = new Size(100, 15);

            SantaMariaPositionButton.Location = new Point(120, 50);
            SantaMariaPositionButton.Size = new Size(100, 15);

            StadiumPositionButton.Location = new Point(120, 70);
            StadiumPositionButton.Size = new Size(100, 15);

            GSMWorldPositionButton.Location = new Point(120, 90);
            GSMWorldPositionButton.Size = new Size(100, 15);

            HotelPositionButton.Location = new Point(120, 110);
            HotelPositionButton.Size = new Size(100, 15);

            RamblaPositionButton.Location = new Point(120, 130);
            RamblaPositionButton.Size = new Size(100, 15);

            ErsingenPositionButton.Location = new Point(120, 150);
            ErsingenPositionButton.Size = new Size(100, 15);

            // The two bottom buttons continue the 20-pixel rhythm below the left column (190, then
            // 220 after a gap, then 240); Close ends at 240+15=255.
            ResetUserButton.Location= new Point(10, 220);
            ResetUserButton.Size= new Size(100, 15);

            CloseButton.Location= new Point(10, 240);
            CloseButton.Size= new Size(100, 15);
        }


        /// <summary>
        /// Every number here is exactly twice its counterpart in Layout_240x320 (x 10→20, 120→240;
        /// height 15→30; width 100→200; row step 20→40), so the arrangement scales by two without
        /// changing.
        /// </summary>
        protected override void Layout_480x640()
        {
            // Left column rows are 40 apart starting at y=20, so the tenth button sits at
            // 20+9·40=380.
            BuroPositionButton.Location = new Point(20, 20);
            BuroPositionButton.Size = new Size(200, 30);

            KronenplatzPositionButton.Location = new Point(20, 60);
            KronenplatzPositionButton.Size = new Size(200, 30);

            BarcelonaPositionButton.Location = new Point(20, 100);
            BarcelonaPositionButton.Size = new Size(200, 30);

            BandoPositionButton.Location = new Point(20, 140);
            BandoPositionButton.Size = new Size(200, 30);

            KapPositionButton.Location = new Point(20, 180);
            KapPositionButton.Size = new Size(200, 30);

            CheckInPositionButton.Location = new Point(20, 220);
            CheckInPositionButton.Size = new Size(200, 30);

            MuseumPositionButton.Location = new Point(20, 260);
            MuseumPositionButton.Size = new Size(200, 30);

            MathebauPositionButton.Location = new Point(20, 300);
            MathebauPositionButton.Size = new Size(200, 30);

            SchlossPositionButton.Location = new Point(20, 340);
            SchlossPositionButton.Size = new Size(200, 30);

            JoernPositionButton.Location = new Point(20, 380);
            JoernPositionButton.Size = new Size(200, 30);

            // The right column starts at x=240, leaving a 20-pixel gap after the left column's
            // 20+200=220 right edge.
            PyramidePositionButton.Location = new Point(240, 20);
            PyramidePositionButton.Size = new Size(200, 30);

            EichePositionButton.Location = new Point(240, 60);
            EichePositionButton.Size = new Size(200, 30);

            SantaMariaPositionButton.Location = new Point(240, 100);
            SantaMariaPositionButton.Size = new Size(200, 30);

            StadiumPositionButton.Location = new Point(240, 140);
            StadiumPositionButton.Size = new Size(200, 30);

            GSMWorldPositionButton.Location = new Point(240, 180);
            GSMWorldPositionButton.Size = new Size(200, 30);

            HotelPositionButton.Location = new Point(240, 220);
            HotelPositionButton.Size = new Size(200, 30);

            RamblaPositionButton.Location = new Point(240, 260);
            RamblaPositionButton.Size = new Size(200, 30);

            ErsingenPositionButton.Location = new Point(240, 300);
            ErsingenPositionButton.Size = new Size(200, 30);

            // Below the left column: 380 plus a 60-pixel gap gives 440, then Close at 480 ends at
            // 510.
            ResetUserButton.Location= new Point(20, 440);
            ResetUserButton.Size = new Size(200, 30);

            CloseButton.Location= new Point(20, 480);
            CloseButton.Size = new Size(200, 30);
        }

        /// <summary>
        /// Clears the stored player name and persists it; the running session keeps whatever it
        /// already loaded, which is why the message asks for a restart.
        /// </summary>
        private void ResetUserButton_Click(object sender, EventArgs e)
        {
            // The player key is set to an empty string in the in-memory Config singleton; nothing
            // reaches storage until WriteConfiguration is called.
            Config.GetInstance().SetConfig(Config.KEY_PLAYER,"");
            // Must follow SetConfig, otherwise the configuration would be written with the old
            // player name still in it.
            Config.GetInstance().WriteConfiguration();
            // Shown after the write has returned, so the message only appears once
            // WriteConfiguration has finished without throwing.
            MessageBox.Show("Your user name was erased. You have to restart the application.");
        }

        private void BuroPositionButton_Click(object sender, EventArgs e)
        {
            // The coordinates are passed as text, not numbers, so no floating-point rounding
            // happens in this class; parsing is left to TemporaryPosition. In every handler here
            // the first string is the value near 2 or 8 and the second the one near 41 or 49.
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.4100", "49.0080"));
        }

        private void KronenplatzPositionButton_Click(object sender, EventArgs e)
        {
            // Precision varies from button to button (four decimals for Buero, fourteen for this
            // one); the string is passed through unchanged either way.
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.40930461883545", "49.00894876595377"));
        }

        private void BarcelonaPositionButton_Click(object sender, EventArgs e)
        {
            // This and the Hotel, GSM World, Stadium, Sagrata Familia and Rambla handlers use
            // values near 2 and 41, unlike the ones near 8 and 49 used by the rest.
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("2.174217", "41.403840"));
        }

        private void BandoPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.41183662414", "49.00302637012289"));
        }

        private void KapPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.412395", "49.006785"));
        }

        private void CheckInPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.410935401916504", "49.005736050397324"));
        }

        private void MuseumPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.4006571769", "49.00774182"));
        }


        private void EichePositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.4107649", "49.009"));
        }

        private void PyramidePositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.403950929641723", "49.00920563349455"));
        }

        private void JoernPositionButton_Click(object sender, EventArgs e)
        {
            // Wired to the button whose caption is "Max".
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.3980", "49.0040"));
        }

        private void SchlossPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.404390811920166", "49.01339977626753"));
        }

        private void MathebauPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("8.409122228622436", "49.01102829935034"));
        }

        private void HotelPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("2.1592453122138977", "41.39179319841042"));
        }

        private void GSMWorldPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("2.1488866209983825", "41.37404913320805"));
        }

        private void StadiumPositionButton_Click(object sender, EventArgs e)
        {
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("2.1211284399032592", "41.380821710801314"));
        }

        private void SantaMariaPositionButton_Click(object sender, EventArgs e)
        {
            // Wired to the button captioned "Sagrata Familia".
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("2.1817490458488464", "41.383468157948734"));
        }

        private void RamblaPositionButton_Click(object sender, EventArgs e)
        {
            // Last of the position handlers; each of them creates its TemporaryPosition and hands
            // it straight to CheatingSetPosition without keeping a reference to it.
            GPSMissionObj.CheatingSetPosition(new ZalleRex.TemporaryPosition("2.175989", "41.373829"));
        }

		/// <summary>
		/// Left empty: the popup holds only fixed buttons whose text and colours are set once in
		/// the constructor, so this base-class hook has nothing to reload.
		/// </summary>
		public override void RefreshMedia()
		{
		}        
    }
} 
