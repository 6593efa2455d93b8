// Stand-in for the GeoFramework GPS library: device access (GpsStream, Devices).
using System;
using System.IO;

namespace GeoFramework.IO
{
    /// <summary>Handles a device event.</summary>
    public delegate void DeviceEventHandler(object sender, DeviceEventArgs e);

    /// <summary>A device event.</summary>
    public class DeviceEventArgs : EventArgs
    {
    }

    /// <summary>Device notifications shared by all GPS streams.</summary>
    public static class Devices
    {
    #pragma warning disable 67
        /// <summary>Raised when probing for devices fails.</summary>
        public static event ExceptionEventHandler DeviceDetectionExceptionOccurred;
    #pragma warning restore 67

        /// <summary>Raised when the GPS device is missing or stops working.</summary>
        public static event DeviceEventHandler DeviceFailure;

        internal static void OnDeviceFailure(object sender) => SafeEvent.Raise(DeviceFailure, sender, new DeviceEventArgs());
    }

    /// <summary>Stream from the machine's GPS device. There is none here: every read raises
    /// Devices.DeviceFailure and throws an IOException.</summary>
    public class GpsStream : ReadOnlyStream
    {
        /// <summary>Never throws; the missing device shows on the first read.</summary>
        public GpsStream()
        {
        }

        /// <summary>Reports the missing device and throws.</summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            Devices.OnDeviceFailure(this);
            throw new IOException("No GPS device was found on this machine.");
        }
    }

    /// <summary>A stream that is only read, from start to end: the device and replay streams.</summary>
    public abstract class ReadOnlyStream : Stream
    {
        public override bool CanRead => true;
        public override bool CanSeek => false;
        public override bool CanWrite => false;
        public override long Length => throw new NotSupportedException();
        public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public override void Flush() { }
        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
        public override void SetLength(long value) => throw new NotSupportedException();
        public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
    }
}
