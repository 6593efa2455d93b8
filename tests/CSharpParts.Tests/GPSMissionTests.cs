using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;
using AlvaLin;
using AWEClientLibrary.Client;
using AWEClientLibrary.WorldModel;
using GPSMission;
using Xunit;
using ZalleRex;

namespace CSharpParts.Tests
{
    /// <summary>The game object against the server stand-in, each test in a fresh domain.</summary>
    public class GPSMissionTests
    {
        /// <summary>
        /// Longitude first, as TemporaryPosition and Game.GoTo take them.
        /// </summary>
        private const string BueroLon = "8.4100", BueroLat = "49.0080";

        [Fact]
        public void LoggingInReachesServerStatusOK()
        {
            Isolated.Run(delegate
            {
                using (Game game = new Game())
                {
                    // The status is polled, since login completes only after the Game constructor
                    // has returned.
                    Assert.True(game.WaitFor(() => game.Mission.ServerStatus.Type == StatusType.OK), "server status " + game.Mission.ServerStatus.Type);
                    // demo is the player that Game.WriteConfig writes by default.
                    Assert.Equal("demo", game.Mission.UserName);
                }
            });
        }

        [Fact]
        public void AnUnknownUserLeadsToRedoLogin()
        {
            Isolated.Run(delegate
            {
                // The pair replaces the default player demo with nobody, a name the test expects
                // the server to refuse.
                using (Game game = new Game("player", "nobody"))
                {
                    Assert.True(game.WaitFor(() => game.RedoLogins > 0), "no RedoLogin");
                    Assert.Equal(StatusType.NotConnected, game.Mission.ServerStatus.Type);
                    // Until the player confirms the popup, the refused name is not sent again
                    // (the queue sends a command each 5 s, a heartbeat when it is idle).
                    Thread.Sleep(20000);
                    Assert.Equal(1, game.RedoLogins);
                    Assert.Equal(1, game.Server.Requests("action=login"));
                }
            });
        }

        [Fact]
        public void APositionUpdateListsTheQuestEntriesNearestFirst()
        {
            Isolated.Run(delegate
            {
                using (Game game = new Game())
                {
                    game.GoTo(BueroLon, BueroLat);
                    Assert.True(game.WaitFor(() => game.Mission.QuestEntries.Count >= 2), "no quest entries");
                    ArrayList entries = game.Mission.QuestEntries;
                    // The entry with id "1" is expected first, as the nearest to the office.
                    Assert.Equal("1", ((WorldObject)entries[0]).GetId());
                    TemporaryPosition here = game.Mission.GetPosition();
                    // Neighbours are compared with <=, so two entries at the same distance may
                    // stand in either order.
                    for (int i = 1; i < entries.Count; i++)
                    {
                        Assert.True(here.GetValidDistanceInMeters(((WorldObject)entries[i - 1]).GetPosition())
                            <= here.GetValidDistanceInMeters(((WorldObject)entries[i]).GetPosition()));
                    }
                }
            });
        }

        [Fact]
        public void EnteringAQuestGivesNewRiddleWithCurrentRiddle()
        {
            Isolated.Run(delegate
            {
                using (Game game = new Game())
                {
                    EnterFirstQuest(game);
                    Assert.Equal("Kronenplatz Trail", game.Mission.CurrentRiddle.Name);
                    Assert.Equal(GameMode.InQuestMode, game.Mission.GameMode);
                    // Riddle reads the first message of the current riddle; right after entering,
                    // it is the riddle text.
                    Assert.Equal(MessageModel.MessageType.RIDDLE_TEXT, Riddle(game).Type);
                }
            });
        }

        [Fact]
        public void AWrongAndARightAnswerGiveTheFailedAndTheSolvedResult()
        {
            Isolated.Run(delegate
            {
                using (Game game = new Game())
                {
                    EnterFirstQuest(game);
                    // The count is taken before answering, so the wait below sees the riddle come
                    // back after the wrong answer, not the one from entering.
                    int riddles = game.NewRiddles;
                    game.Mission.AnswerQuest(Riddle(game), "a door");
                    Assert.True(game.WaitFor(() => game.HasMessage(MessageModel.MessageType.RIDDLE_RESULT_FAILED)), "no failed result");
                    Assert.True(game.WaitFor(() => game.NewRiddles > riddles), "the riddle did not come back");

                    game.Mission.AnswerQuest(Riddle(game), "Piano");
                    Assert.True(game.WaitFor(() => game.HasMessage(MessageModel.MessageType.RIDDLE_RESULT)), "no solved result");
                    // Riddle(game) is read again on each poll, since CurrentRiddle changes once
                    // the quest moves on; its first message then asks for a location.
                    Assert.True(game.WaitFor(() => Riddle(game).Type == MessageModel.MessageType.RIDDLE_LOC), "no next riddle");
                }
            });
        }

        [Fact]
        public void GoldInRangeIsPickedUpAndItemPickupCarriesTheAmount()
        {
            Isolated.Run(delegate
            {
                using (Game game = new Game())
                {
                    int gold = 0;
                    game.Mission.ItemPickup += delegate(ItemPickupEventArgs args) { gold += args.Gold; };
                    // About 0.0005° north and east of the office: 0.0005 × 111195 ≈ 56 m north
                    // and, times cos 49°, about 37 m east.
                    game.GoTo("8.4105", "49.0085");
                    Assert.True(game.WaitFor(() => gold > 0), "no ItemPickup");
                    // Exactly 10 means one heap; the client's inventory model must show the same
                    // total.
                    Assert.Equal(10, gold);
                    Assert.Equal(10, CommandQueueClient.GetConfigurationInstance().GetInventoryModel().GoldCount);
                }
            });
        }

        [Fact]
        public void GoldOwnedOrOutOfReachIsNotTakenForGoldFromPickups()
        {
            Isolated.Run(delegate
            {
                using (Game game = new Game())
                {
                    AutomatedInteraction automated = new AutomatedInteraction(new AWEServiceProvider());
                    game.GoTo("8.4100", "49.0080");
                    // The player's position on the world server must be valid before the pickup
                    // attempt.
                    Assert.True(game.WaitFor(() => CommandQueueClient.GetWorldServer().GetCurrentPlayerPosition().IsValid()), "no position");
                    // The heap is 0.092° of latitude and 0.09° of longitude away: about 10.2 km
                    // north and 6.6 km east, some 12 km in all.
                    automated.AutoPickupGold(new Item(new TemporaryPosition("8.5000", "49.1000"), "", "far", "Gold", null, "", "", 10, InventoryModel.WearableSlots.UNEQUIPPED, null));
                    // This call's result is ignored; it comes first, so the checked call sees the
                    // gold rise from 20 to 30.
                    automated.AutoReceive(Inventory(20), game.Mission);
                    // No heap was picked up (the one 12 km away is out of reach), so 10 more gold
                    // are not reported as received.
                    Assert.Equal(0, automated.AutoReceive(Inventory(30), game.Mission));
                }
            });
        }

        [Fact]
        public void TheDistanceComparerGivesEqualForTiesAndForItself()
        {
            GPSMission.WODistanceComparer comparer = new GPSMission.WODistanceComparer(new TemporaryPosition("8.4100", "49.0080"));
            Item a = new Item(new TemporaryPosition("8.4105", "49.0085"), "", "a", "a", null, "", "", 1, InventoryModel.WearableSlots.UNEQUIPPED, null);
            Item b = new Item(new TemporaryPosition("8.4105", "49.0085"), "", "b", "b", null, "", "", 1, InventoryModel.WearableSlots.UNEQUIPPED, null);
            // Both items stand at the same point, so comparing them either way, or one with
            // itself, gives 0.
            Assert.Equal(0, comparer.Compare(a, b));
            Assert.Equal(0, comparer.Compare(b, a));
            Assert.Equal(0, comparer.Compare(a, a));
        }

        [Fact]
        public void SendWayMarkWithAPictureUploadsItAndReportsOK()
        {
            Isolated.Run(delegate
            {
                using (Game game = new Game())
                {
                    game.GoTo(BueroLon, BueroLat);
                    Assert.True(game.WaitFor(() => game.Mission.ServerStatus.Type == StatusType.OK), "not logged in");
                    // A random name in the temp directory keeps the picture apart from other runs.
                    string picture = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".jpg");
                    // A blank 64 × 48 bitmap saved as JPEG serves as the picture to upload.
                    using (Bitmap photo = new Bitmap(64, 48))
                    {
                        photo.Save(picture, ImageFormat.Jpeg);
                    }
                    // Nullable, so the wait can tell "no callback yet" from a callback with any
                    // status.
                    Status? result = null;
                    game.Mission.SendWayMark("Here", picture, true, delegate(Status status) { result = status; });
                    Assert.True(game.WaitFor(() => result.HasValue), "no way mark result");
                    Assert.Equal(StatusType.OK, result.Value.Type);
                    // The airnote must come back with the text and an image id ending in
                    // upper-case .JPG, though the file was saved as .jpg.
                    Assert.True(game.WaitFor(() => Game.HasAirnote("Here", ".JPG")), "the way mark did not come back with its picture");
                    File.Delete(picture);
                }
            });
        }

        [Fact]
        public void TheReplayFileMovesGPSPositionUpdateAndSetsGPSStatusOK()
        {
            Isolated.Run(delegate
            {
                // The pair replaces the empty default replay_file, so the mission takes its
                // positions from replay.nmea.
                using (Game game = new Game("replay_file", "replay.nmea"))
                {
                    // Synchronized, because the handler adds entries while the test thread reads
                    // the count.
                    ArrayList seen = ArrayList.Synchronized(new ArrayList());
                    game.Mission.GPSPositionUpdate += delegate(GPSHelperEventArgs args) { seen.Add(args.Position.Latitude.DecimalDegrees); };
                    Assert.True(game.WaitFor(() => seen.Count >= 2), "fewer than two position updates");
                    Assert.Equal(49.008, (double)seen[0], 3);
                    // A larger second latitude means the replay moved the player north.
                    Assert.True((double)seen[1] > (double)seen[0], "the position did not move");
                    Assert.Equal(StatusType.OK, game.Mission.GPSStatus.Type);
                }
            });
        }

        /// <summary>
        /// Enters the first listed quest entry, then waits until both the NewRiddle count and
        /// CurrentRiddle show it, since callers read CurrentRiddle next.
        /// </summary>
        private static void EnterFirstQuest(Game game)
        {
            game.GoTo(BueroLon, BueroLat);
            Assert.True(game.WaitFor(() => game.Mission.QuestEntries.Count > 0), "no quest entries");
            game.Mission.EnterQuest((WorldObject)game.Mission.QuestEntries[0]);
            Assert.True(game.WaitFor(() => game.NewRiddles > 0 && game.Mission.CurrentRiddle != null), "no NewRiddle");
        }

        /// <summary>An inventory that holds the amount of gold and nothing else.</summary>
        private static InventoryModel Inventory(int gold)
        {
            // One gold item with no position, typed through the type system's gold id, whose
            // amount is the gold count.
            WorldObjectSet carried = new WorldObjectSet();
            carried.Add(new Item(null, "", "gold", "Gold", AWEClientLibrary.Types.TypeSystem.GetWOType(AWEClientLibrary.Types.TypeSystem.GOLD_ID), "", "", gold, InventoryModel.WearableSlots.UNEQUIPPED, null));
            return new InventoryModel(carried);
        }

        private static MessageModel Riddle(Game game)
        {
            // The tests check the riddle through its first message only.
            return (MessageModel)game.Mission.CurrentRiddle.Messages[0];
        }
    }
}
