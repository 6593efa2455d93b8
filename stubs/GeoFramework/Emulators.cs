// Stand-in for the GeoFramework GPS library: the text-file replay emulator.
using System;
using System.IO;
using System.Text;
using System.Threading;

namespace GeoFramework.Gps.Emulators
{
    /// <summary>A read-only stream replaying a text file one line (plus CRLF) per ReadInterval, looping at
    /// the end. The file is opened lazily; file errors are reported and retried, never thrown.</summary>
    public class TextFileEmulator : GeoFramework.IO.ReadOnlyStream
    {
        private readonly string file;
        private readonly object readLock = new object();
        private readonly ManualResetEvent closed = new ManualResetEvent(false);
        private StreamReader reader;
        private byte[] pending = new byte[0];
        private int pendingOffset;
        private DateTime nextLine = DateTime.MinValue;

        /// <summary>Raised each time the replay reaches the end of the file.</summary>
        public event EventHandler EndOfFileReached;

        /// <summary>Raised when the file cannot be opened or read; the emulator retries after ReadInterval.</summary>
        public event ExceptionEventHandler EmulationExceptionOccurred;

        /// <summary>Remembers the file name; never throws.</summary>
        public TextFileEmulator(string file) => this.file = file;

        /// <summary>Time between two lines (default 1 s).</summary>
        public TimeSpan ReadInterval { get; set; } = TimeSpan.FromSeconds(1);

        public override bool CanRead => !closed.WaitOne(0);

        /// <summary>Blocks until the next line is due, then returns (part of) it; returns 0 if closed meanwhile.</summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            if (!CanRead)
            {
                throw new ObjectDisposedException(nameof(TextFileEmulator));
            }
            lock (readLock)
            {
                while (pendingOffset >= pending.Length)
                {
                    TimeSpan wait = nextLine - DateTime.UtcNow;
                    if (closed.WaitOne(wait > TimeSpan.Zero ? wait : TimeSpan.Zero))
                    {
                        return 0;
                    }
                    string line = NextLine();
                    if (line != null)
                    {
                        pending = Encoding.ASCII.GetBytes(line + "\r\n");
                        pendingOffset = 0;
                        nextLine = DateTime.UtcNow + ReadInterval;
                    }
                }
                int n = Math.Min(count, pending.Length - pendingOffset);
                Array.Copy(pending, pendingOffset, buffer, offset, n);
                pendingOffset += n;
                return n;
            }
        }

        /// <summary>The next non-blank line; null for a blank line, or after EOF or an error (which delay the retry).</summary>
        private string NextLine()
        {
            try
            {
                reader ??= new StreamReader(file, Encoding.ASCII);
                string line = reader.ReadLine();
                if (line != null)
                {
                    return line.Trim().Length == 0 ? null : line.TrimEnd();
                }
                CloseReader();
                SafeEvent.Raise(EndOfFileReached, this, EventArgs.Empty);
            }
            catch (Exception ex)
            {
                CloseReader();
                SafeEvent.Raise(EmulationExceptionOccurred, this, new ExceptionEventArgs(ex));
            }
            nextLine = DateTime.UtcNow + ReadInterval;
            return null;
        }

        private void CloseReader()
        {
            reader?.Dispose();
            reader = null;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && !closed.WaitOne(0))
            {
                closed.Set();
                lock (readLock)
                {
                    CloseReader();
                }
            }
            base.Dispose(disposing);
        }
    }
}
