/*
 * Checks way marks, photo tasks, gold pickup, server messages, sounds and downloaded images in the
 * running program. Each test starts through ProgramUnderTest and is placed with Teleport where a
 * position matters. Three helpers share the screen points: OpenWayMarking opens way marking from
 * the status screen, TakePhoto takes its picture, and TakeTaskPhoto takes the photo of the task at
 * Buero. Uploads are confirmed through the popups the program shows and through program.Server:
 * Game.HasAirnote for what arrived, Server.Requests for how often, and Server.Stop for a failing
 * upload.
 */
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using AWEClientLibrary.Client;
using AWEClientLibrary.WorldModel;
using GPSMissionWM5PPC;
using Xunit;
using ZalleRex;

namespace CSharpParts.Tests
{
    /// <summary>Way marks, photo tasks, gold, messages, sounds and server images in the running program.</summary>
    public class WayMarkAndMediaTests
    {
        [Fact]
        public void AWayMarkWithNoteAndPhotoIsUploadedAndDropped()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    // Buero gives the way mark a position; without one the server answers with a
                    // message instead, as a later test shows.
                    program.Teleport("Buero");
                    Control wayMarking = OpenWayMarking(program);
                    program.SetText(wayMarking, "Meet here");
                    TakePhoto(program, wayMarking);
                    // The point at 197,285 sends the way mark, after a Yes confirmation.
                    program.Tap(wayMarking, 197, 285);
                    program.Click("Yes");
                    Assert.True(program.WaitFor(() => program.Find("WayMarking") == null && program.Find<OKPopup>() != null), "no \"Waymark uploaded\"");
                    // Waits until Game.HasAirnote finds the typed note together with a .JPG photo.
                    Assert.True(program.WaitFor(() => Game.HasAirnote("Meet here", ".JPG")), "the way mark did not come back with its photo");
                }
            });
        }

        [Fact]
        public void AnUploadErrorKeepsTheWayMarkAndShowsTheError()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    program.Teleport("Buero");
                    Control wayMarking = OpenWayMarking(program);
                    TakePhoto(program, wayMarking);
                    // With the server stopped the upload fails, and OK closes the error dialog.
                    program.Server.Stop();
                    program.Tap(wayMarking, 197, 285);
                    program.Click("Yes");
                    program.Click("OK");
                    // The way marking must stay undisposed with its send button enabled again for
                    // a retry.
                    Assert.True(program.WaitFor(() => !wayMarking.IsDisposed && wayMarking.GetChildAtPoint(new System.Drawing.Point(197, 285)).Enabled), "the way mark did not stay open for a retry");
                }
            });
        }

        [Fact]
        public void APhotoTaskInRangeIsTakenAndShared()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    Control task = TakeTaskPhoto(program);
                    // Tapping Share uploads the photo and closes the task, after which an OKPopup
                    // is shown.
                    program.Tap(task, 197, 285);
                    Assert.True(program.WaitFor(() => task.IsDisposed && program.Find<OKPopup>() != null), "no \"Photo uploaded\"");
                    Assert.True(program.WaitFor(() => Game.HasAirnote("", ".JPG")), "the photo did not arrive");
                }
            });
        }

        [Fact]
        public void TappingShareTwiceUploadsThePhotoOnce()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    Control task = TakeTaskPhoto(program);
                    program.Tap(task, 197, 285);
                    // Both taps are posted with BeginInvoke before the first is handled; only one
                    // POST may reach the server within the 10000 wait.
                    program.Tap(task, 197, 285);
                    Assert.True(program.WaitFor(() => task.IsDisposed && program.Find<OKPopup>() != null), "no \"Photo uploaded\"");
                    Assert.False(Game.WaitFor(() => program.Server.Requests("POST") > 1, 10000), "the photo was uploaded twice");
                }
            });
        }

        [Fact]
        public void GoldInRangeIsPickedUpAndShownWithItsAmount()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    // Teleporting to Mathebau alone picks up gold there, with no tap.
                    program.Teleport("Mathebau");
                    Assert.True(program.WaitFor(() => program.Find<PickedUpPopup>() != null), "no gold picked up");
                    // The gold count and the popup text must both show the amount of 15.
                    Assert.Equal(15, program.OnUi(() => CommandQueueClient.GetConfigurationInstance().GetInventoryModel().GoldCount));
                    Assert.Contains("15", program.TextsOf(program.Find<PickedUpPopup>()));
                }
            });
        }

        [Fact]
        public void AServerMessageShowsInANormalPopup()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = ProgramUnderTest.Playing())
                {
                    // Without a position the server answers the way mark with a message.
                    Control wayMarking = OpenWayMarking(program);
                    program.Tap(wayMarking, 197, 285);
                    program.Click("Yes");
                    Assert.True(program.WaitFor(() => program.Find<NormalPopup>() != null), "no message popup");
                    // The message text must mention the position.
                    Assert.Contains("position", program.TextsOf(program.Find<NormalPopup>()));
                }
            });
        }

        [Fact]
        public void APopupsSoundReachesTheMediaPlayer()
        {
            Isolated.Run(delegate
            {
                // There is no StartPlaying here; the test waits only for the news sound.
                using (ProgramUnderTest program = new ProgramUnderTest("cheating", "True"))
                {
                    // ManagedSound keeps its player in a non-public static property, which is read
                    // here by reflection.
                    PropertyInfo player = typeof(ManagedSound).GetProperty("mediaPlayer", BindingFlags.NonPublic | BindingFlags.Static);
                    // The player must exist and its URL must end with the news sound file.
                    Assert.True(program.WaitFor(() => player.GetValue(null, null) != null
                        && ((AxWMPLib.AxWindowsMediaPlayer)player.GetValue(null, null)).URL.EndsWith("news.mp3")), "the news sound was not played");
                }
            });
        }

        [Fact]
        public void ServerImagesAreDownloadedAndSwappedIn()
        {
            Isolated.Run(delegate
            {
                // Deleting the cached image before start means that, with remote_media on, it has
                // to be downloaded.
                File.Delete(Path.Combine(LocalDirectoryManager.EnsureDirectory("Images"), "quest1.png"));
                using (ProgramUnderTest program = new ProgramUnderTest("cheating", "True", "remote_media", "True"))
                {
                    program.StartPlaying();
                    program.Teleport("Buero");
                    Assert.True(program.WaitFor(() => program.Find<CustomListView>().Items.Items.Count > 0), "no missions");
                    program.Tap(program.Find<MissionSelection>(), 120, 229);
                    Assert.True(program.WaitFor(() => program.Find("MissionDetailPopup") != null), "no mission detail");
                    Control detail = program.Find("MissionDetailPopup");
                    // The picture box is taken once, and the wait then polls its Image until it is
                    // 240 wide.
                    PictureBox picture = (PictureBox)program.OnUi(() => detail.GetChildAtPoint(new System.Drawing.Point(120, 120)));
                    Assert.True(program.WaitFor(() => picture.Image != null && picture.Image.Width == 240), "the server image was not swapped in");
                }
            });
        }

        /// <summary>Goes to the photo task and takes its photo; Share is then on the popup.</summary>
        private static Control TakeTaskPhoto(ProgramUnderTest program)
        {
            program.Teleport("Buero");
            Assert.True(program.WaitFor(() => program.Find("PhotoRequestPopup") != null), "no photo task");
            Control task = program.Find("PhotoRequestPopup");
            // This point takes the task's photo; a control at the share point appears only
            // afterwards.
            program.Tap(task, 170, 285);
            Assert.True(program.WaitFor(() => task.GetChildAtPoint(new System.Drawing.Point(197, 285)) != null), "no share button after the photo");
            return task;
        }

        /// <summary>Takes a photo with way marking's camera button.</summary>
        private static void TakePhoto(ProgramUnderTest program, Control wayMarking)
        {
            // The camera button at this point fills the picture box at 120,130.
            program.Tap(wayMarking, 120, 285);
            Assert.True(program.WaitFor(() => ((PictureBox)wayMarking.GetChildAtPoint(new System.Drawing.Point(120, 130))).Image != null), "no photo taken");
        }

        /// <summary>Opens way marking with the status screen's photo button.</summary>
        private static Control OpenWayMarking(ProgramUnderTest program)
        {
            program.Tap(program.Find<NavigationBar>(), 225, 43);
            Assert.True(program.WaitFor(() => program.Find<StatusScreen>().Visible), "no status screen");
            // On the status screen this point opens way marking.
            program.Tap(program.Find<StatusScreen>(), 120, 208);
            Assert.True(program.WaitFor(() => program.Find("WayMarking") != null), "no way marking");
            return program.Find("WayMarking");
        }
    }
}
