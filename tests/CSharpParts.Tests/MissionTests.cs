/*
 * Drives the running program through the Kronenplatz Trail mission from outside. Each test starts
 * a ProgramUnderTest already past the news with cheating on, teleports with the debug panel, types
 * answers and taps fixed screen points. The helpers build on one another: EnterKronenplatzTrail
 * gets from Buero into the text riddle, SolveTheFirstRiddle adds the right answer, and Answer and
 * CloseResult answer once and dismiss the result. Taps and key presses are queued on the UI thread
 * without waiting, so each following step waits on a condition that WaitFor evaluates on the UI
 * thread.
 */
using System.Drawing;
using System.Windows.Forms;
using GPSMissionWM5PPC;
using Xunit;

namespace CSharpParts.Tests
{
    /// <summary>Missions in the running program against the server stand-in.</summary>
    public class MissionTests
    {
        [Fact]
        public void EnteringAMissionShowsItsRiddle()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    EnterKronenplatzTrail(program);
                    // TextsOf joins the riddle screen's child texts with bars, so Contains finds
                    // the riddle wherever it sits among them.
                    Assert.Contains("What has keys", program.TextsOf(program.Find<TextRiddleScreen>()));
                }
            });
        }

        [Fact]
        public void AWrongAndARightAnswerGiveTheirResultPopups()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    EnterKronenplatzTrail(program);
                    // The wrong answer comes first, then the right one on the same riddle, so the
                    // riddle must stay answerable after a wrong result popup is closed.
                    Answer(program, "a door");
                    CloseResult(program, "is not the answer");
                    Answer(program, "piano");
                    CloseResult(program, "Right!");
                    Assert.True(program.WaitFor(() => program.Find<LocationRiddleScreen>() != null), "no location riddle after the right answer");
                }
            });
        }

        [Fact]
        public void ASecondReturnWhileTheAnswerIsPendingSendsNoSecondAnswer()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    EnterKronenplatzTrail(program);
                    program.SetText(program.Find<TextRiddleScreen>(), "a door");
                    // The photo task at Buero is up first; the keys go to it until it is closed.
                    Assert.True(program.WaitFor(() => program.Find("PhotoRequestPopup") != null), "no photo task");
                    // The point lies on the control that closes the photo task, as the next wait
                    // shows.
                    program.Tap(program.Find("PhotoRequestPopup"), 60, 285);
                    Assert.True(program.WaitFor(() => program.Find("PhotoRequestPopup") == null), "the photo task did not close");
                    // Press posts both keys with BeginInvoke, so they run back to back on the UI
                    // thread while the first answer is still pending.
                    program.Press(Keys.Return);
                    program.Press(Keys.Return);
                    CloseResult(program, "is not the answer");
                    // The SolveRiddle request count must stay at one for the whole 10000 wait;
                    // Assert.False fails as soon as a second request is counted.
                    Assert.False(Game.WaitFor(() => program.Server.Requests("SolveRiddle") > 1, 10000), "the answer was sent twice");
                }
            });
        }

        [Fact]
        public void ReachingALocationRiddleGivesTheCheckpoint()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    SolveTheFirstRiddle(program);
                    // Reaching the place of the location riddle gives its own result popup before
                    // the next text riddle.
                    program.Teleport("Kronenplatz");
                    CloseResult(program, "You have reached");
                    Assert.True(program.WaitFor(() => program.Find<TextRiddleScreen>() != null), "no riddle after the checkpoint");
                }
            });
        }

        [Fact]
        public void TheLastRiddleGivesTheMissionEndWithTheGold()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    SolveTheFirstRiddle(program);
                    program.Teleport("Kronenplatz");
                    CloseResult(program, "You have reached");
                    Assert.True(program.WaitFor(() => program.Find<TextRiddleScreen>() != null), "no last riddle");
                    Answer(program, "footsteps");
                    CloseResult(program, "Right!");
                    // The mission end shows EOQPopup, and the gold, read on the UI thread, must
                    // then stand at 100.
                    Assert.True(program.WaitFor(() => program.Find<EOQPopup>() != null), "no mission end");
                    Assert.Equal(100, program.OnUi(() => AWEClientLibrary.Client.CommandQueueClient.GetConfigurationInstance().GetInventoryModel().GoldCount));
                    // Tapping this point closes the mission end and leads back to the visible
                    // mission list.
                    program.Tap(program.Find<EOQPopup>(), 120, 285);
                    Assert.True(program.WaitFor(() => program.Find<EOQPopup>() == null && program.Find<MissionSelection>().Visible), "not back at the mission list");
                }
            });
        }

        [Fact]
        public void LeavingAMissionReturnsToTheList()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    EnterKronenplatzTrail(program);
                    // This navigation bar point opens the status screen, and the status screen
                    // point below leaves the mission after a Yes confirmation.
                    program.Tap(program.Find<NavigationBar>(), 225, 43);
                    Assert.True(program.WaitFor(() => program.Find<StatusScreen>().Visible), "no status screen");
                    program.Tap(program.Find<StatusScreen>(), 60, 229);
                    program.Click("Yes");
                    Assert.True(program.WaitFor(() => program.Find<MissionSelection>().Visible && program.Find<CustomListView>().Items.Items.Count == 3), "not back at the mission list");
                }
            });
        }

        [Fact]
        public void TheKeyboardMovesTheAnswerAboveItAndHidesTheStatusBar()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    EnterKronenplatzTrail(program);
                    TextRiddleScreen riddle = program.Find<TextRiddleScreen>();
                    program.Tap(riddle, 60, 230);
                    Assert.True(program.WaitFor(() => !program.Find<StatusBarControl>().Visible), "no keyboard mode");
                    // The stand-in's keyboard starts at y 214 of the screen; the riddle screen is at y 59.
                    Assert.True(program.OnUi(delegate
                    {
                        // Only the first TextBox among the riddle's direct children is checked;
                        // with none, the delegate returns false.
                        foreach (Control child in riddle.Controls)
                        {
                            if (child is TextBox)
                            {
                                // The screen bottom is the box's bottom plus the riddle's offset:
                                // a bottom of 150 gives 209, which is above the keyboard, while a
                                // bottom of 160 gives 219 and fails.
                                return child.Bottom + 59 <= 214;
                            }
                        }
                        return false;
                    }), "the answer is under the keyboard");
                }
            });
        }

        /// <summary>From Buero, accept the nearest mission and start it.</summary>
        private static void EnterKronenplatzTrail(ProgramUnderTest program)
        {
            program.Teleport("Buero");
            CustomListView list = program.Find<CustomListView>();
            // The list is found once and its items are re-read on each poll; the mission must be
            // listed first because the next tap hits the first row.
            Assert.True(program.WaitFor(() => list.Items.Items.Count > 0 && list.Items[0].Name == "Kronenplatz Trail"), "the mission is not listed first");
            program.Tap(program.Find<MissionSelection>(), 120, 229);
            Assert.True(program.WaitFor(() => program.Find("MissionDetailPopup") != null), "no mission detail");
            // This point accepts the mission; the wait then needs the detail popup gone, the text
            // riddle made and the riddle screen shown.
            program.Tap(program.Find("MissionDetailPopup"), 170, 285);
            Assert.True(program.WaitFor(() => program.Find("MissionDetailPopup") == null && program.Find<TextRiddleScreen>() != null
                && program.Find<RiddleScreen>().Visible), "no riddle screen");
        }

        /// <summary>Enters the mission and answers its text riddle; the location riddle follows.</summary>
        private static void SolveTheFirstRiddle(ProgramUnderTest program)
        {
            EnterKronenplatzTrail(program);
            Answer(program, "piano");
            CloseResult(program, "Right!");
            Assert.True(program.WaitFor(() => program.Find<LocationRiddleScreen>() != null), "no location riddle");
        }

        private static void Answer(ProgramUnderTest program, string answer)
        {
            // Waits until the control at the answer button's point is enabled, so the tap below
            // lands on an active button.
            Assert.True(program.WaitFor(() => program.Find<TextRiddleScreen>() != null && program.Find<TextRiddleScreen>().GetChildAtPoint(new Point(178, 230)).Enabled), "no riddle to answer");
            TextRiddleScreen riddle = program.Find<TextRiddleScreen>();
            // SetText writes into every TextBox child of the riddle screen.
            program.SetText(riddle, answer);
            program.Tap(riddle, 178, 230);
        }

        /// <summary>Waits for the result popup with the text and closes it.</summary>
        private static void CloseResult(ProgramUnderTest program, string text)
        {
            Assert.True(program.WaitFor(() => program.Find<RiddleResultPopup>() != null), "no result popup");
            RiddleResultPopup result = program.Find<RiddleResultPopup>();
            // The popup must contain the given text, such as Right! or is not the answer, before
            // it is closed.
            Assert.Contains(text, program.TextsOf(result));
            program.Tap(result, 120, 285);
            // The wait checks the captured popup, so a new result popup opening afterwards cannot
            // satisfy it.
            Assert.True(program.WaitFor(() => result.IsDisposed), "the result popup did not close");
        }
    }
}
