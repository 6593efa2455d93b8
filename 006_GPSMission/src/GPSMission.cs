/*
 * Runs the game core between the screens, the server client and the GPS. Start brings the parts up
 * and calls Login when a player is configured. From then on the command queue client calls back
 * through the observer methods, which rebuild the quest entries, gold heaps, active quest and
 * statuses and raise the events the screens listen to. GPS callbacks feed currentPosition, which
 * NotifyNewWorld uses for distance checks and pickups, unless a hand-set position has turned
 * cheating on. NotifyMessages sets flags that the next NotifyNewWorld and NotifyQuests read and
 * clear, and a way mark spans SendWayMark and UploadFinished.
 */
using System;
using System.Collections;
using System.Drawing;
using AlvaLin;
using AWEClientLibrary.Client;
using AWEClientLibrary.Protocol;
using AWEClientLibrary.Types;
using AWEClientLibrary.WorldModel;
using GeoFramework;
using ZalleRex;

namespace GPSMission
{
    public delegate void GPSMissionGeneralUpdateHandler();

    /// <summary>
    /// Derived from whether a quest is active; see the GameMode property.
    /// </summary>
    public enum GameMode
    {
        InQuestMode,
        OutQuestMode,
    }

    public delegate void GameModeChangedHandler(GameModeChangedEventArgs args);

    public interface IGPSMissionGUI
    {
        void HandleServerEvents(ServerEventList serverevents);

        string DoAlphaConfigDialog();
        void DoErrorDialog(string message, bool fatal);
        void RedoLogin();
        void Close();
        /// <summary>
        /// Shows the Testrunner as a dialog; the client is wired and its server started, and the
        /// game does not observe it yet.
        /// </summary>
        void DoTestrunnerDialog();
    }

    /// <summary>
    /// The game: starts the lower parts, logs in, turns the client library's notifications into
    /// game events and states, and carries out what the screens ask for.
    /// </summary>
    public class GPSMission : ICallingView, AWEObserver, AirnoteObserver, QueueObserver
    {
        public delegate void WayMarkDropedDelegate(Status status);

        /// <summary>The configuration file in the Config directory beside the program.</summary>
        public const string ConfigFile = "gpsmission.cfg";
        /// <summary>Config key: "True" walks the built-in tour instead of a GPS device.</summary>
        public const string KeyTour = "tour";
        /// <summary>
        /// Passed when the server connection starts and returned by GetSmallClientString.
        /// </summary>
        private const string VersionInfo = "GPSMission/1.0/WM5PPC";
        /// <summary>
        /// Each name is declared with the SoundManager during Start, before the server client is
        /// created.
        /// </summary>
        private static readonly string[] Sounds = { "ok.mp3", "check_reached.mp3", "riddle_failed.mp3",
            "riddle_solved.mp3", "mission_success.mp3", "found_gold.mp3", "news.mp3", "phototask.mp3" };
        /// <summary>
        /// NotifyNewWorld announces photo tasks closer than this to a valid position.
        /// </summary>
        private static readonly Distance PhotoTaskRange = new Distance(50, DistanceUnit.Meters);

        public event StartupProgressHandler StartupProgress;
        public event StatusUpdateEventHandler GPSStatusUpdate;
        public event StatusUpdateEventHandler ServerStatusUpdate;
        public event GPSPositionUpdateHandler GPSPositionUpdate;
        public event NewInventoryHandler NewInventory;
        public event GPSMissionGeneralUpdateHandler NewQuests;
        public event GPSMissionGeneralUpdateHandler NewEnvironment;
        public event GPSMissionGeneralUpdateHandler NewRiddle;
        public event GameModeChangedHandler GameModeChanged;
        public event NewMessageHandler NewMessage;
        public event NewPhotoTaskHandler NewPhotoTask;
        public event ItemPickupHandler ItemPickup;
        public event NewNewsHandler NewNews;

        private IGPSMissionGUI gui;
        private CommandQueueClient cqc;
        private GPSHelper gps;
        private AutomatedInteraction automated;
        /// <summary>
        /// Both statuses start NotConnected and are replaced as a whole by SetServerStatus and
        /// SetGPSStatus.
        /// </summary>
        private Status serverStatus = new Status(StatusType.NotConnected, "");
        private Status gpsStatus = new Status(StatusType.NotConnected, "");
        /// <summary>
        /// Null until the first GPS fix or hand-set position; GetPosition covers the null.
        /// </summary>
        private TemporaryPosition currentPosition;
        /// <summary>
        /// CheatingSetPosition sets this and nothing clears it, so from then on GPS updates and
        /// state changes are ignored.
        /// </summary>
        private bool cheating;
        private ArrayList questEntries = new ArrayList();
        /// <summary>
        /// Null until the first NotifyNewWorld.
        /// </summary>
        private ArrayList closeGold;
        private Quest currentRiddle;
        private string userName = "";
        /// <summary>
        /// The inventory model last handed to AutomatedInteraction; an unchanged reference raises
        /// no inventory events.
        /// </summary>
        private InventoryModel lastInventory;
        /// <summary>
        /// An EOQ message in NotifyMessages sets this, and it is cleared after the next inventory
        /// change has been checked. That way the rise from that change is not counted as picked-up
        /// gold.
        /// </summary>
        private bool eoqFlag;
        /// <summary>
        /// A failed riddle result sets this so NotifyQuests raises NewRiddle even when the riddle
        /// text is unchanged; NotifyQuests clears it.
        /// </summary>
        private bool riddleFailed;
        /// <summary>
        /// Holds the answer only while AnswerQuest runs the action; GetUserMessage exposes it.
        /// </summary>
        private string userMessage = "";
        /// <summary>
        /// Keyed by object id and never emptied, so each photo task is announced at most once per
        /// run.
        /// </summary>
        private Hashtable announcedPhotoTasks = new Hashtable();
        /// <summary>
        /// The text and callback are kept from SendWayMark until UploadFinished takes them.
        /// </summary>
        private string wayMarkText;
        private WayMarkDropedDelegate wayMarkDone;
        /// <summary>
        /// Set when the server does not know the login and cleared by Login; while it is set, a
        /// lost session is not logged in again.
        /// </summary>
        private bool loginRefused;

        public GPSMission(IGPSMissionGUI gui)
        {
            this.gui = gui;
        }

        #region Properties

        public Config Configuration { get { return Config.GetInstance(); } }
        public Status ServerStatus { get { return serverStatus; } }
        public Status GPSStatus { get { return gpsStatus; } }
        public TemporaryPosition CurrentPosition { get { return currentPosition; } }
        /// <summary>Quest entries of the environment, nearest first; never null.</summary>
        public ArrayList QuestEntries { get { return questEntries; } }
        /// <summary>Gold heaps of the environment.</summary>
        public ArrayList CloseGold { get { return closeGold; } }
        /// <summary>The active quest; its first message is the riddle to solve now.</summary>
        public Quest CurrentRiddle { get { return currentRiddle; } }
        /// <summary>
        /// Follows currentRiddle, so NotifyQuests reads it before and after replacing the riddle.
        /// </summary>
        public GameMode GameMode { get { return currentRiddle != null ? GameMode.InQuestMode : GameMode.OutQuestMode; } }
        /// <summary>
        /// Null before Start creates the GPS helper.
        /// </summary>
        public TrackHistory TrackHistory { get { return gps != null ? gps.GetTrackHistory() : null; } }
        public string UserName { get { return userName; } }

        #endregion

        #region Start, login, shutdown

        /// <summary>
        /// Starts the lower parts in the order they need: type system, config, images and sounds,
        /// the server client, the Testrunner when the config says cheating, the login and the GPS.
        /// </summary>
        public void Start()
        {
            // The type system is initialized only when it is not set up yet.
            if (TypeSystem.GetWOType() == null)
            {
                TypeSystem.InitializeTypeSystem();
            }
            Config config = Config.GetInstance();
            if (!config.LoadConfiguration(ConfigFile))
            {
                // Start then returns with nothing else started, so cqc and gps stay null.
                gui.DoErrorDialog("The configuration file Config\\" + ConfigFile + " is missing or broken.", true);
                return;
            }
            // Without a server address the player is asked for one. It is saved before the image
            // and sound managers use it.
            if (string.IsNullOrEmpty(config.GetConfig(Config.KEY_IP)))
            {
                config.SetConfig(Config.KEY_IP, gui.DoAlphaConfigDialog());
                config.WriteConfiguration();
            }

            // Images and sounds load from the server root and from the media path under the
            // subdomain.
            string mediaUrl = GetServerSubdomain() + "/media/";
            ImageManager.Init(GetServerIPandPort() + "/", mediaUrl, LocalDirectoryManager.EnsureDirectory("Images"), new Size(240, 240));
            SoundManager.Init(GetServerIPandPort() + "/", mediaUrl, LocalDirectoryManager.EnsureDirectory("Sounds"));
            foreach (string sound in Sounds)
            {
                SoundManager.GetInstance().DeclareLocalSound(sound, 0);
            }

            // Server content events go straight to the GUI; the other notifications reach this
            // object as its observer.
            CommandQueueInterpreter interpreter = new CommandQueueInterpreter(this);
            interpreter.ServerContentEvent += new CommandQueueInterpreter.ServerContentEventEventHandler(gui.HandleServerEvents);
            cqc = CommandQueueClient.GetConfigurationInstance(this, interpreter);
            // With cheating on, the connection starts with an empty player and password so the
            // Testrunner can use it before any login.
            if (config.GetConfig(Config.KEY_CHEATING) == bool.TrueString)
            {
                cqc.StartServer(VersionInfo, "", "");
                gui.DoTestrunnerDialog();
            }
            cqc.AddObserver(this, "GPSMission");
            cqc.AirnoteClient(this);
            // A new helper on each Start, so the pickup expectation starts at zero.
            automated = new AutomatedInteraction(new AWEServiceProvider());

            // A missing player key counts as empty, so the screens are told a login is missing
            // instead of Login being called.
            userName = config.GetConfig(Config.KEY_PLAYER) ?? "";
            bool loginMissing = userName == "";
            if (StartupProgress != null)
            {
                StartupProgress(new StartupEventArgs(userName, loginMissing));
            }
            if (!loginMissing)
            {
                Login();
            }

            // The GPS starts last, and its handlers are attached before Initialize so updates from
            // then on reach them.
            gps = new GPSHelper();
            gps.GpsPositionUpdate += new GPSPositionUpdateHandler(gps_GpsPositionUpdate);
            gps.GPSStateChanged += new GPSStateChangedHandler(gps_GPSStateChanged);
            // The tour takes precedence over an NMEA replay file, which takes precedence over a
            // real device.
            if (config.GetConfig(KeyTour) == bool.TrueString)
            {
                gps.Initialize(new TourDeviceRules());
            }
            else if (!string.IsNullOrEmpty(config.GetConfig(Config.KEY_NMEA_REPLAY_FILE)))
            {
                gps.Initialize(new MockDeviceRules());
            }
            else
            {
                gps.Initialize(new DeviceRules());
            }
        }

        /// <summary>
        /// Logs in with the configured player and password; starts the server connection on the
        /// first call.
        /// </summary>
        public void Login()
        {
            string player = Config.GetInstance().GetConfig(Config.KEY_PLAYER);
            string password = Config.GetInstance().GetConfig(Config.KEY_PASSWORD) ?? "";
            // The configured name stands until NotifyNewCharacter replaces it with the character's
            // name.
            userName = player;
            loginRefused = false;
            // When the background is already running, for example because it was started for the
            // Testrunner, only the user is switched. Otherwise the connection starts with these
            // credentials.
            if (cqc.BackgroundIsRunning)
            {
                cqc.ChangeUser(player, password);
            }
            else
            {
                cqc.StartServer(VersionInfo, player, password);
            }
            // Login and a first position update are queued. The server status stays Searching
            // until NotifyOnlineStatus sees a working network while logged in.
            cqc.Login();
            cqc.PositionUpdate();
            SetServerStatus(StatusType.Searching);
            if (StartupProgress != null)
            {
                StartupProgress(new StartupEventArgs(player, false));
            }
        }

        public void Shutdown()
        {
            // Each part is checked because Start may have returned before creating it.
            if (gps != null)
            {
                gps.KillGps();
            }
            if (cqc != null)
            {
                cqc.StopPositionUpdates();
                cqc.StopServer();
            }
            ManagedSound.KillSoundsystem();
        }

        #endregion

        #region What the screens ask for

        /// <summary>The current position, or an invalid one before the first fix.</summary>
        public TemporaryPosition GetPosition()
        {
            // Each call returns a new invalid position; callers check IsValid before measuring
            // distances.
            return currentPosition ?? new TemporaryPosition(false);
        }

        /// <summary>Runs the quest entry's action that starts its quest.</summary>
        public void EnterQuest(WorldObject quest)
        {
            // Only the first action runs, and the loop with break just takes it from the
            // enumeration. A quest entry without actions sends nothing but still resets the track.
            foreach (PlayerAction action in quest.GetActions())
            {
                cqc.ExecutePlayerAction(cqc.CreateActionInstance(action));
                break;
            }
            if (gps != null)
            {
                gps.ResetTrackHistory();
            }
        }

        /// <summary>Sends the answer with the riddle's action, as its text parameter and as the message.</summary>
        public void AnswerQuest(MessageModel riddle, string answer)
        {
            // Only the riddle's first action is used, and every TEXT parameter in it gets the
            // answer.
            foreach (PlayerAction action in riddle.Actions)
            {
                PlayerActionInstance instance = cqc.CreateActionInstance(action);
                if (instance.Parameters != null)
                {
                    foreach (PlayerActionParameter parameter in instance.Parameters)
                    {
                        if (parameter.ParamType.GetId() == "TEXT")
                        {
                            parameter.ParamValue = answer;
                        }
                    }
                }
                // The answer is set only around the call, so GetUserMessage returns it while the
                // action executes and an empty string afterwards.
                userMessage = answer;
                cqc.ExecutePlayerAction(instance);
                userMessage = "";
                break;
            }
        }

        /// <summary>Leaves the running quest; false when there is none.</summary>
        public bool CancelCurrentQuest()
        {
            if (currentRiddle == null)
            {
                return false;
            }
            cqc.CancelQuest(currentRiddle);
            return true;
        }

        /// <summary>
        /// Drops a way mark at the current position: the picture is uploaded first, then the
        /// airnote names it; done is called with the result.
        /// </summary>
        public void SendWayMark(string message, string pictureFile, bool showToOthers, WayMarkDropedDelegate done)
        {
            wayMarkText = message;
            wayMarkDone = done;
            // An empty file name skips the upload and calls UploadFinished with an empty id and
            // file, which drops the note without a picture.
            if (pictureFile != "")
            {
                // The note is dropped later, when the client reports the upload through
                // UploadFinished.
                cqc.Upload(pictureFile, new string[] { "JPG" });
            }
            else
            {
                UploadFinished("", "");
            }
        }

        /// <summary>Debug teleport: the position is set by hand from now on.</summary>
        public void CheatingSetPosition(TemporaryPosition p)
        {
            cheating = true;
            currentPosition = p;
            SetGPSStatus(StatusType.OK);
            if (cqc != null && cqc.BackgroundIsRunning)
            {
                // Both a queued and an atomic position update are requested for the new position.
                cqc.PositionUpdate();
                cqc.AtomicPositionUpdate();
            }
            if (GPSPositionUpdate != null)
            {
                // Raised with a zero azimuth and an unknown method because no GPS fix stands
                // behind the position.
                GPSPositionUpdate(new GPSHelperEventArgs(new Azimuth(0), p, Method.Unknown, TrackHistory));
            }
        }

        public string GetSmallClientString()
        {
            return VersionInfo;
        }

        /// <summary>True while a gold rise is the reward of a finished quest.</summary>
        public bool QueryEOQFlag()
        {
            return eoqFlag;
        }

        #endregion

        #region ICallingView

        public string GetUserMessage()
        {
            return userMessage;
        }

        public string GetServerIPandPort()
        {
            return Config.GetInstance().GetConfig(Config.KEY_IP);
        }

        public string GetServerSubdomain()
        {
            return Config.GetInstance().GetConfig(Config.KEY_SUBDIR);
        }

        #endregion

        #region GPS

        private void gps_GpsPositionUpdate(GPSHelperEventArgs currentGPSData)
        {
            // Once a position has been set by hand, real fixes would overwrite it, so they are
            // dropped.
            if (cheating)
            {
                return;
            }
            currentPosition = currentGPSData.Position;
            // Positions are only sent once the server background is running; screens are notified
            // either way.
            if (cqc != null && cqc.BackgroundIsRunning)
            {
                cqc.PositionUpdate();
            }
            if (GPSPositionUpdate != null)
            {
                GPSPositionUpdate(currentGPSData);
            }
        }

        private void gps_GPSStateChanged(GPSStateEventArgs state)
        {
            if (cheating)
            {
                return;
            }
            // Initializing and Searching both show Searching, and any state not listed counts as
            // NotConnected.
            switch (state.State)
            {
                case GPSState.Initializing:
                case GPSState.Searching:
                    SetGPSStatus(StatusType.Searching);
                    break;
                case GPSState.OK:
                    SetGPSStatus(StatusType.OK);
                    break;
                case GPSState.NoGPSDeviceFound:
                    SetGPSStatus(StatusType.NotConnected);
                    break;
                case GPSState.Error:
                    SetGPSStatus(StatusType.Error);
                    break;
                default:
                    SetGPSStatus(StatusType.NotConnected);
                    break;
            }
        }

        private void SetGPSStatus(StatusType type)
        {
            gpsStatus = new Status(type, "");
            if (GPSStatusUpdate != null)
            {
                GPSStatusUpdate(new StatusUpdateEventArgs(gpsStatus));
            }
        }

        private void SetServerStatus(StatusType type)
        {
            serverStatus = new Status(type, "");
            if (ServerStatusUpdate != null)
            {
                ServerStatusUpdate(new StatusUpdateEventArgs(serverStatus));
            }
        }

        #endregion

        #region AWEObserver

        /// <summary>
        /// Rebuilds the quest entries and gold heaps, picks up gold in range, reports gold
        /// received, a new inventory and photo tasks in range.
        /// </summary>
        public void NotifyNewWorld()
        {
            // The position is read once, so every distance check, the sorting and the pickups use
            // the same value; it is invalid before the first fix.
            TemporaryPosition position = GetPosition();
            ArrayList entries = new ArrayList();
            ArrayList gold = new ArrayList();
            EnvironmentModel environment = cqc.GetEnvironmentModel();
            if (environment != null)
            {
                foreach (WorldObject wo in environment.WorldObjects)
                {
                    // Each world object goes into at most one bucket; other types are ignored
                    // here.
                    string type = wo.GetItemType().GetId();
                    if (type == "QUESTENTRY")
                    {
                        entries.Add(wo);
                    }
                    else if (type == TypeSystem.GOLD_ID)
                    {
                        gold.Add(wo);
                    }
                    else if (type == "PHOTOTASK" && !announcedPhotoTasks.Contains(wo.GetId())
                        && position.IsValid() && wo.GetDistanceTo(position).IsLessThan(PhotoTaskRange))
                    {
                        announcedPhotoTasks.Add(wo.GetId(), wo);
                        if (NewPhotoTask != null)
                        {
                            NewPhotoTask(new NewPhotoTaskEventArgs(wo));
                        }
                    }
                }
            }
            // Entries are sorted nearest first. They count as changed when the count or any id at
            // the same place differs, so if walking turns A,B into B,A, NewQuests is raised.
            entries.Sort(new WODistanceComparer(position));
            bool questsChanged = entries.Count != questEntries.Count;
            for (int i = 0; !questsChanged && i < entries.Count; i++)
            {
                questsChanged = ((WorldObject)entries[i]).GetId() != ((WorldObject)questEntries[i]).GetId();
            }
            questEntries = entries;
            // The gold list is replaced on every call, even when nothing changed.
            closeGold = gold;

            // No pickup is tried without a valid position, and AutoPickupGold checks the 40 meter
            // range itself.
            if (position.IsValid())
            {
                foreach (Item heap in gold)
                {
                    automated.AutoPickupGold(heap);
                }
            }

            InventoryModel inventory = cqc.GetInventoryModel();
            // The check is by reference, so only a new inventory model reaches AutoReceive and the
            // inventory events.
            if (inventory != lastInventory)
            {
                int received = automated.AutoReceive(inventory, this);
                // The flag is cleared after AutoReceive has read it, so one EOQ message suppresses
                // counting for a single inventory change.
                eoqFlag = false;
                lastInventory = inventory;
                if (received > 0 && ItemPickup != null)
                {
                    ItemPickup(new ItemPickupEventArgs(received));
                }
                if (NewInventory != null)
                {
                    NewInventory(new NewInventoryEventArgs(inventory));
                }
            }

            // NewEnvironment is raised on every call and NewQuests only on a change, both after
            // the inventory events.
            if (NewEnvironment != null)
            {
                NewEnvironment();
            }
            if (questsChanged && NewQuests != null)
            {
                NewQuests();
            }
        }

        /// <summary>
        /// The first quest of the list is the active one; a new riddle, or a failed answer, gives
        /// NewRiddle, and entering or leaving gives GameModeChanged.
        /// </summary>
        public void NotifyQuests()
        {
            // The mode and riddle are captured first, because GameMode is derived from
            // currentRiddle.
            GameMode oldMode = GameMode;
            Quest old = currentRiddle;
            ArrayList quests = cqc.GetQuestsModel().QuestList;
            currentRiddle = quests.Count > 0 ? (Quest)quests[0] : null;

            // The riddle counts as changed after a flagged failure, when a quest appears or goes
            // away, or when the id or the first message text differs. old.Id is reached only when
            // both quests are non-null.
            bool changed = riddleFailed || (old == null) != (currentRiddle == null)
                || (currentRiddle != null && (old.Id != currentRiddle.Id || RiddleText(old) != RiddleText(currentRiddle)));
            riddleFailed = false;
            // Leaving a quest raises GameModeChanged but no NewRiddle.
            if (changed && currentRiddle != null && NewRiddle != null)
            {
                NewRiddle();
            }
            if (GameMode != oldMode && GameModeChanged != null)
            {
                GameModeChanged(new GameModeChangedEventArgs(GameMode));
            }
        }

        private static string RiddleText(Quest quest)
        {
            // A quest without messages has an empty riddle text.
            return quest.Messages.Count > 0 ? ((MessageModel)quest.Messages[0]).MessageText : "";
        }

        /// <summary>Reports the new messages, oldest first.</summary>
        public void NotifyMessages(int newCount)
        {
            ArrayList history = cqc.GetMsgHistory().GetHistory();
            // newCount is capped at the history size. Example: newCount 3 with 10 entries reports
            // indexes 2, 1, 0, and newCount 0 reports nothing.
            for (int i = Math.Min(newCount, history.Count) - 1; i >= 0; i--)
            {
                MessageModel message = (MessageModel)history[i];
                if (message.Type == MessageModel.MessageType.EOQ)
                {
                    // The flags are set before NewMessage is raised, and the next NotifyNewWorld
                    // and NotifyQuests read them.
                    eoqFlag = true;
                }
                if (message.Type == MessageModel.MessageType.RIDDLE_RESULT_FAILED)
                {
                    riddleFailed = true;
                }
                if (NewMessage != null)
                {
                    NewMessage(new NewMessageEventArgs(message));
                }
            }
        }

        public void NotifyNews()
        {
            if (NewNews != null)
            {
                NewNews(new NewNewsEventArgs(cqc.GetNews()));
            }
        }

        public void NotifyOnlineStatus(NetworkState.NetworkOpinion network)
        {
            switch (network)
            {
                case NetworkState.NetworkOpinion.JUST_FINE:
                    // A working network shows OK only while logged in; any other opinion except
                    // FATAL shows Searching.
                    SetServerStatus(cqc.IsLoggedIn() ? StatusType.OK : StatusType.Searching);
                    break;
                case NetworkState.NetworkOpinion.FATAL:
                    SetServerStatus(StatusType.Error);
                    break;
                default:
                    SetServerStatus(StatusType.Searching);
                    break;
            }
        }

        /// <summary>
        /// An unknown user brings the login back, and the refused name waits for the player's
        /// next Login; a lost session logs in again.
        /// </summary>
        public void NotifyNotLoggedIn(bool unknownLoginHandle)
        {
            if (unknownLoginHandle)
            {
                loginRefused = true;
                SetServerStatus(StatusType.NotConnected);
                gui.RedoLogin();
            }
            else if (!loginRefused)
            {
                cqc.Login();
            }
        }

        public void NotifyNewCharacter()
        {
            // Replaces the configured login name with the character's name.
            userName = cqc.GetPCModel().GetStandardCharacter().GetNiceName();
            if (StartupProgress != null)
            {
                StartupProgress(new StartupEventArgs(userName, false));
            }
        }

        public void NotifyNewCapabilities()
        {
        }

        public void NotifyNewSkills()
        {
        }

        public void NotifyNewServerBuild(string newBuild)
        {
        }

        #endregion

        #region AirnoteObserver, QueueObserver

        public void NotifyAirnotes()
        {
        }

        /// <summary>
        /// After the picture upload (uploadId "" without a picture) the airnote is dropped; a
        /// failed upload reports an error.
        /// </summary>
        public void UploadFinished(string uploadId, string localFile)
        {
            // The callback is taken and cleared first, so a repeated or unrelated upload result
            // finds none and returns.
            WayMarkDropedDelegate done = wayMarkDone;
            wayMarkDone = null;
            if (done == null)
            {
                return;
            }
            // A file with no id means the upload failed, and no airnote is dropped.
            if (localFile != "" && uploadId == "")
            {
                done(new Status(StatusType.Error, "The picture could not be uploaded."));
                return;
            }
            // The upload id names the picture; it is empty when no picture was sent.
            cqc.DropAirnote(wayMarkText, MessageModel.MessageType.WAYMARKER, uploadId, "");
            done(new Status(StatusType.OK, ""));
        }

        public void NotifyUserCommands(string[] usrCmnds)
        {
        }

        #endregion
    }
}
