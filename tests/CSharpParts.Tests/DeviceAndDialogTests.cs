/*
 * Exercises the phone program end to end through ProgramUnderTest, each test inside Isolated.Run
 * and a using block so the program is disposed afterwards. Tests work from outside the program:
 * Tap presses screen points, Click presses a button by its text, Press sends a key, and Find
 * locates controls. Every check of the program's state polls with WaitFor, because the program
 * reacts on its own UI thread. Reads of that state, such as Config values, go through OnUi so they
 * run on that same thread.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using GPSMissionWM5PPC;
using Xunit;
using ZalleRex;

namespace CSharpParts.Tests
{
    /// <summary>Registration, the debug panel, the record key and the start-up dialogs.</summary>
    public class DeviceAndDialogTests
    {
        [Fact]
        public void RegisteringNeedsTheTermsAndLogsTheNewUserIn()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest("player", ""))
                {
                    LoginPopup login = Register(program, "carol");
                    // This first attempt skips the tap at (178, 265) that the test name ties to
                    // the terms. Clicking OK dismisses the resulting message, and the popup must
                    // still show three text boxes, meaning it stayed in register mode.
                    program.Tap(login, 178, 286);
                    program.Click("OK");
                    Assert.True(program.WaitFor(() => !login.IsDisposed && TextBoxes(login) == 3), "not in register mode after the terms error");
                    program.Tap(login, 178, 265);
                    program.Tap(login, 178, 286);
                    // The popup closes only when registration and login succeed, so IsDisposed is
                    // the success signal.
                    Assert.True(program.WaitFor(() => login.IsDisposed), "the new user was not logged in");
                    Assert.Equal("carol", program.OnUi(() => Config.GetInstance().GetConfig(Config.KEY_PLAYER)));
                }
            });
        }

        [Fact]
        public void ATakenNameShowsTheErrorAndBackReturnsToLogin()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest("player", ""))
                {
                    // "demo" is expected to be taken already. The taps that follow are the same
                    // ones that succeed for "carol", so only the name causes the error.
                    LoginPopup login = Register(program, "demo");
                    program.Tap(login, 178, 265);
                    program.Tap(login, 178, 286);
                    program.Click("OK");
                    Assert.True(program.WaitFor(() => !login.IsDisposed && TextBoxes(login) == 3), "the popup left register mode");
                    // Point (60, 265) is the Back button; login mode is recognised by having two
                    // text boxes instead of three.
                    program.Tap(login, 60, 265);
                    Assert.True(program.WaitFor(() => TextBoxes(login) == 2), "Back did not return to login mode");
                }
            });
        }

        [Fact]
        public void TheDebugPanelMovesThePlayerAndChangesTheUser()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest("cheating", "True"))
                {
                    program.StartPlaying();
                    program.Teleport("Barcelona");
                    // Barcelona must have no missions, so the list is hidden. Buero must then show
                    // it again with exactly three entries.
                    Assert.True(program.WaitFor(() => !program.Find<CustomListView>().Visible), "missions are listed in Barcelona");
                    program.Teleport("Buero");
                    Assert.True(program.WaitFor(() => program.Find<CustomListView>().Visible && program.Find<CustomListView>().Items.Items.Count == 3), "no missions at Buero");
                    program.Press(Keys.F1);
                    program.Click("Change User");
                    program.Click("OK");
                    program.Click("Close");
                    // Changing the user must leave a "player," line in the config file that the
                    // program writes to disk.
                    Assert.Contains("player,", File.ReadAllLines(Path.Combine(LocalDirectoryManager.EnsureDirectory("Config"), GPSMission.GPSMission.ConfigFile)));
                }
            });
        }

        [Fact]
        public void TheRecordKeyOpensWayMarkingWithTheCamera()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest("cheating", "True"))
                {
                    program.StartPlaying();
                    // The record key's handler is a private field holding a NativeWindow. The test
                    // reaches it through reflection so it can feed it a message directly.
                    object recordKey = typeof(MainForm).GetField("recordKey", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(program.Form);
                    program.OnUi(delegate
                    {
                        // What the phone sends when the record key (0xC4) is pressed.
                        Message hotkey = Message.Create(((NativeWindow)recordKey).Handle, 0x0312, (IntPtr)0xC4, IntPtr.Zero);
                        // WndProc is protected, so it is invoked by reflection, on the UI thread
                        // because this runs inside OnUi. 0x0312 is the Windows WM_HOTKEY message,
                        // and its wParam carries the key id.
                        recordKey.GetType().GetMethod("WndProc", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(recordKey, new object[] { hotkey });
                        return true;
                    });
                    Assert.True(program.WaitFor(() => program.Find("WayMarking") != null), "no way marking");
                    Control wayMarking = program.Find("WayMarking");
                    // The camera stub writes a new JPEG on each ShowDialog, and the PictureBox at
                    // (120, 130) must end up showing it.
                    Assert.True(program.WaitFor(() => ((PictureBox)wayMarking.GetChildAtPoint(new System.Drawing.Point(120, 130))).Image != null), "no photo taken");
                }
            });
        }

        [Fact]
        public void AMissingServerAddressIsAskedFor()
        {
            Isolated.Run(delegate
            {
                // This callback runs after the program starts and before the using body. With "ip"
                // set to "", a configuration dialog must open as the second form, and every text
                // box in it gets the test server's address.
                using (ProgramUnderTest program = new ProgramUnderTest(true, delegate(ProgramUnderTest started)
                {
                    Assert.True(started.WaitFor(() => Application.OpenForms.Count > 1), "no configuration dialog");
                    started.OnUi(delegate
                    {
                        foreach (Control control in Application.OpenForms[1].Controls)
                        {
                            if (control is TextBox)
                            {
                                control.Text = started.Server.Url;
                            }
                        }
                        return true;
                    });
                    started.Click("OK");
                }, "ip", ""))
                {
                    // A news popup appears only after the program has reached the server, which
                    // shows the typed address was used and then saved as KEY_IP.
                    Assert.True(program.WaitFor(() => program.Find<NewsPopup>() != null), "no news from the server at the address given");
                    Assert.Equal(program.Server.Url, program.OnUi(() => Config.GetInstance().GetConfig(Config.KEY_IP)));
                }
            });
        }

        [Fact]
        public void AMissingConfigurationEndsTheProgramWithAnError()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest(false, delegate(ProgramUnderTest started) { started.Click("OK"); }))
                {
                    // There is no window left to wait on here, so the program's Closed flag is
                    // polled through Game.WaitFor with a limit of 10000.
                    Assert.True(Game.WaitFor(() => program.Closed, 10000), "the program did not end");
                }
            });
        }

        /// <summary>Switches the login to register mode and fills in the new user.</summary>
        private static LoginPopup Register(ProgramUnderTest program, string name)
        {
            Assert.True(program.WaitFor(() => program.Find<LoginPopup>() != null), "no login popup");
            LoginPopup login = program.Find<LoginPopup>();
            // In login mode this point is the register button; register mode adds a third text
            // box.
            program.Tap(login, 178, 286);
            Assert.True(program.WaitFor(() => TextBoxes(login) == 3), "no register mode");
            program.OnUi(delegate
            {
                // The first two controls are taken to be the name and password boxes, so this
                // depends on the order in which the popup adds its controls.
                login.Controls[0].Text = name;
                login.Controls[1].Text = "pw1";
                return true;
            });
            return login;
        }

        /// <summary>
        /// Counts direct children only; text boxes nested inside panels are not counted.
        /// </summary>
        private static int TextBoxes(Control control)
        {
            int count = 0;
            foreach (Control child in control.Controls)
            {
                count += child is TextBox ? 1 : 0;
            }
            return count;
        }
    }
}
