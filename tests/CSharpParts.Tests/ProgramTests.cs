/*
 * Starts the whole program in several ways: from a written configuration with a replay file,
 * without a player, with quitting, and at an unsupported screen size. It also checks that a GPS
 * update repaints the status screen, and it tests NavigationBar on its own. Most tests build a
 * ProgramUnderTest from setting pairs and wait on UI conditions. The unsupported-size test builds
 * a MainForm directly, and the navigation bar tests build a bar through Bar.
 */
using System.Drawing;
using System.Windows.Forms;
using GPSMissionWM5PPC;
using Xunit;

namespace CSharpParts.Tests
{
    /// <summary>The program from its own start, against the server stand-in.</summary>
    public class ProgramTests
    {
        [Fact]
        public void TheProgramStartsToTheMissionListWithTheConfiguredPlayerAndTheReplay()
        {
            Isolated.Run(delegate
            {
                // Without cheating no Skip is clicked; StartPlaying waits for the news and taps
                // its start point.
                using (ProgramUnderTest program = new ProgramUnderTest("replay_file", "replay.nmea"))
                {
                    program.StartPlaying();

                    MissionSelection missions = program.Find<MissionSelection>();
                    CustomListView list = program.Find<CustomListView>();
                    Assert.True(program.WaitFor(() => missions.Visible && list.Items.Items.Count == 3), "no missions listed");
                    Assert.Equal("Kronenplatz Trail", program.OnUi(() => list.Items[0].Name));
                    // AllLightsGreen passes only when every StopLightControl in the status bar
                    // reads Green.
                    Assert.True(program.WaitFor(() => AllLightsGreen(program)), "the status lights are not green");
                }
            });
        }

        [Fact]
        public void WithoutAPlayerTheLoginLogsInAndTheTutorialFollows()
        {
            Isolated.Run(delegate
            {
                // An empty player setting makes the program ask for a login before the news.
                using (ProgramUnderTest program = new ProgramUnderTest("player", ""))
                {
                    Assert.True(program.WaitFor(() => program.Find<LoginPopup>() != null), "no login popup");
                    LoginPopup login = program.Find<LoginPopup>();
                    // The two text boxes are set on the UI thread; the delegate returns true only
                    // because OnUi takes a function with a result.
                    program.OnUi(delegate
                    {
                        login.Controls[0].Text = "alice";
                        login.Controls[1].Text = "secret";
                        return true;
                    });
                    // Tapping this point submits the login; the entered name must then be the
                    // configured player.
                    program.Tap(login, 125, 280);
                    Assert.True(program.WaitFor(() => program.Find<LoginPopup>() == null), "the login did not close");
                    Assert.Equal("alice", program.OnUi(() => ZalleRex.Config.GetInstance().GetConfig("player")));
                    Assert.True(program.WaitFor(() => program.Find("TutorialPopup") != null), "no tutorial after the login");
                    program.Tap(program.Find("TutorialPopup"), 120, 150);
                    Assert.True(program.WaitFor(() => program.Find("TutorialPopup") == null && program.Find<NewsPopup>() != null), "no news after the tutorial");
                }
            });
        }

        [Fact]
        public void QuitGameClosesTheProgramAfterConfirmation()
        {
            Isolated.Run(delegate
            {
                // Cheating makes the constructor click Skip past the Testrunner before the game
                // comes up.
                using (ProgramUnderTest program = new ProgramUnderTest("cheating", "True"))
                {
                    program.StartPlaying();
                    program.Tap(program.Find<NavigationBar>(), 225, 43);
                    Assert.True(program.WaitFor(() => program.Find<StatusScreen>().Visible), "no status screen");
                    // This status screen point quits; after Yes, Closed turns true once the UI
                    // thread has ended, which needs Application.Run to return.
                    program.Tap(program.Find<StatusScreen>(), 120, 229);
                    program.Click("Yes");
                    Assert.True(Game.WaitFor(() => program.Closed, 10000), "the program did not end");
                }
            });
        }

        [Fact]
        public void AnUnsupportedScreenSizeShowsTheFallback()
        {
            Isolated.Run(delegate
            {
                // A MainForm made directly on the test thread at 320 by 240; no message loop runs,
                // and only the constructed controls are checked.
                using (MainForm form = new MainForm(new Size(320, 240)))
                {
                    Assert.Equal(SeldeTor.Resolution.UNSUPPORTED, form.DefaultResolution);
                    Assert.IsType<FallbackControl>(form.Controls[0]);
                    Assert.Equal("Resolution not supported.", form.Controls[0].Controls[0].Text);
                    // ToArgb compares the plain colour values, so the message's text and
                    // background colours must differ.
                    Assert.NotEqual(form.Controls[0].Controls[0].BackColor.ToArgb(), form.Controls[0].Controls[0].ForeColor.ToArgb());
                }
            });
        }

        [Fact]
        public void AGPSUpdateRepaintsTheStatusScreen()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest("replay_file", "replay.nmea"))
                {
                    program.StartPlaying();
                    program.Tap(program.Find<NavigationBar>(), 225, 43);
                    StatusScreen status = program.Find<StatusScreen>();
                    // Also waits for a TrackHistory on the game that MapTests.GameOf returns.
                    Assert.True(program.WaitFor(() => status.Visible && MapTests.GameOf(program).TrackHistory != null), "no status screen with a track");
                    // Minus one marks the update as not yet handled; the posted delegate sets it
                    // to the count, 0 or more.
                    int invalidated = -1;
                    program.OnUi(delegate
                    {
                        int count = 0;
                        // Counts the status screen's Invalidated events; subscribing, moving the
                        // position and posting the check all run on the UI thread.
                        InvalidateEventHandler counter = delegate { count++; };
                        status.Invalidated += counter;
                        MapTests.GameOf(program).CheatingSetPosition(new ZalleRex.TemporaryPosition("8.4100", "49.0080"));
                        // Runs right after the status screen has handled the update.
                        program.Form.BeginInvoke(new MethodInvoker(delegate
                        {
                            status.Invalidated -= counter;
                            invalidated = count;
                        }));
                        return true;
                    });
                    Assert.True(program.WaitFor(() => invalidated >= 0), "the update was not handled");
                    // A count of 0 means the update was handled without invalidating the status
                    // screen.
                    Assert.True(invalidated > 0, "the status screen was not repainted");
                }
            });
        }

        [Fact]
        public void RemovingATabBeforeTheSelectedOneKeepsTheSelectedTab()
        {
            // A control made on the test's thread installs the Windows Forms synchronization
            // context there, which no message loop serves; in its own domain it stays there.
            Isolated.Run(delegate
            {
                using (NavigationBar bar = Bar("Missions", "Status", "Map"))
                {
                    // Map is the third tab, index 2; the handler is added after this so only the
                    // removal's event is recorded.
                    bar.SetIndex("Map");
                    string shown = null;
                    bar.SelectedIndexChanged += delegate(NavigationBarItem current) { shown = current.Text; };
                    // Removing the first tab shifts Map from index 2 to 1; the test expects the
                    // removal to raise the event with Map still selected.
                    bar.RemoveItem("Missions");
                    Assert.Equal("Map", shown);
                    Assert.Equal(1, bar.SelectedIndex);
                }
            });
        }

        [Fact]
        public void RemovingTheOnlyTabLeavesTheNavigationBarEmpty()
        {
            Isolated.Run(delegate
            {
                using (NavigationBar bar = Bar("Missions"))
                {
                    // With the bar emptied, a new tab that is added and selected must come out at
                    // index 0.
                    bar.RemoveItem("Missions");
                    bar.AddItem(new NavigationBarItem("Riddle", null, null));
                    bar.SetIndex("Riddle");
                    Assert.Equal(0, bar.SelectedIndex);
                }
            });
        }

        private static NavigationBar Bar(params string[] tabs)
        {
            NavigationBar bar = new NavigationBar(SeldeTor.Resolution.WIDTH_240_HEIGHT_320);
            foreach (string tab in tabs)
            {
                bar.AddItem(new NavigationBarItem(tab, null, null));
            }
            return bar;
        }

        private static bool AllLightsGreen(ProgramUnderTest program)
        {
            foreach (Control light in program.Find<StatusBarControl>().Controls)
            {
                // Lights are matched by type name and their State is read by reflection, comparing
                // its text with Green; other controls are skipped, so a bar with no lights counts
                // as all green.
                if (light.GetType().Name == "StopLightControl" && light.GetType().GetProperty("State").GetValue(light, null).ToString() != "Green")
                {
                    return false;
                }
            }
            return true;
        }
    }
}
