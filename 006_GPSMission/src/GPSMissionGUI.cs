namespace GPSMission
{
    public delegate void StartupProgressHandler(StartupEventArgs args);
    public delegate void NewMessageHandler(NewMessageEventArgs args);
    public delegate void NewPhotoTaskHandler(NewPhotoTaskEventArgs args);
    public delegate void NewInventoryHandler(NewInventoryEventArgs args);
    public delegate void ItemPickupHandler(ItemPickupEventArgs args);
    public delegate void NewNewsHandler(NewNewsEventArgs args);
    /// <summary>
    /// Connection or position state shown to the user; starts NotConnected, then Searching until
    /// OK or Error.
    /// </summary>
    public enum StatusType
    {
        NotConnected,
        Searching,
        OK,
        Error,
    }
    /// <summary>
    /// Carries the new status to subscribers each time it changes.
    /// </summary>
    public delegate void StatusUpdateEventHandler(StatusUpdateEventArgs args);
}
