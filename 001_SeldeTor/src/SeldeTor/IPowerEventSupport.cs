namespace SeldeTor {
    /// <summary>
    /// Implemented by parts that need to react to device power events.
    /// </summary>
    public interface IPowerEventSupport {
        //Called when a power event has happend by the powerMonitor
        //object in the ObvovioConfiguration
        void NotifyPowerEvent(DevicePowerEvent powerevent);
    }
}
