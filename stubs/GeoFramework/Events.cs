// Stand-in for the GeoFramework GPS library: event arguments and delegates of the core namespace.
using System;

namespace GeoFramework
{
    /// <summary>Handles a new position.</summary>
    public delegate void PositionEventHandler(object sender, PositionEventArgs e);

    /// <summary>Handles a new bearing.</summary>
    public delegate void AzimuthEventHandler(object sender, AzimuthEventArgs e);

    /// <summary>Handles a reported exception.</summary>
    public delegate void ExceptionEventHandler(object sender, ExceptionEventArgs e);

    /// <summary>A position and the local time of the fix.</summary>
    public class PositionEventArgs : EventArgs
    {
        /// <summary>Stamps the position with DateTime.Now.</summary>
        public PositionEventArgs(Position position) : this(position, DateTime.Now)
        {
        }

        /// <summary>Uses the given local time stamp.</summary>
        public PositionEventArgs(Position position, DateTime timeStamp)
        {
            Position = position;
            PositionTimeStamp = timeStamp;
        }

        /// <summary>The new position.</summary>
        public Position Position { get; }

        /// <summary>Local time of the fix.</summary>
        public DateTime PositionTimeStamp { get; }
    }

    /// <summary>A new bearing.</summary>
    public class AzimuthEventArgs : EventArgs
    {
        /// <summary>Wraps a bearing.</summary>
        public AzimuthEventArgs(Azimuth azimuth) => Azimuth = azimuth;

        /// <summary>The bearing.</summary>
        public Azimuth Azimuth { get; }
    }

    /// <summary>An exception reported through an event instead of thrown.</summary>
    public class ExceptionEventArgs : EventArgs
    {
        /// <summary>Wraps an exception.</summary>
        public ExceptionEventArgs(Exception exception) => Exception = exception;

        /// <summary>The exception.</summary>
        public Exception Exception { get; }
    }

    /// <summary>Invokes handlers so that one that throws cannot end the raising thread.</summary>
    internal static class SafeEvent
    {
        internal static void Raise(Delegate handlers, object sender, EventArgs e)
        {
            if (handlers == null)
            {
                return;
            }
            foreach (Delegate d in handlers.GetInvocationList())
            {
                try
                {
                    d.DynamicInvoke(sender, e);
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
