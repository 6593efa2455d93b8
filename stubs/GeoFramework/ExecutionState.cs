// Stand-in for the GeoFramework GPS library: state of the NMEA interpreter's reader.
namespace GeoFramework.Gps
{
    /// <summary>State of an interpreter's reader thread.</summary>
    public enum ExecutionState
    {
        /// <summary>Not reading.</summary>
        Stopped,
        /// <summary>The reader thread is running.</summary>
        Running,
        /// <summary>The stream ended or threw an IOException; call Restart.</summary>
        RestartNeeded,
        /// <summary>The stream threw an unexpected exception; call Resume.</summary>
        StopNeeded
    }
}
