using AWEClientLibrary.Protocol;

namespace GPSMission
{
    public delegate void GPSMissionGeneralUpdateHandler();

    /// <summary>
    /// Whether the player is currently inside a quest or outside one.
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

        /// <summary>
        /// Returns the string entered in the configuration dialog.
        /// </summary>
        string DoAlphaConfigDialog();
        /// <summary>
        /// When fatal is true the message reports an unrecoverable error.
        /// </summary>
        void DoErrorDialog(string message, bool fatal);
        void RedoLogin();
        void Close();
    }
}
