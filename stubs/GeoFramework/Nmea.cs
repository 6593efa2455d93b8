// Stand-in for the GeoFramework GPS library: NMEA-0183 sentences and the stream interpreter.
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace GeoFramework.Gps.Nmea
{
    /// <summary>Handles a received sentence.</summary>
    public delegate void NmeaSentenceEventHandler(object sender, NmeaSentenceEventArgs e);

    /// <summary>A received sentence.</summary>
    public class NmeaSentenceEventArgs : EventArgs
    {
        /// <summary>Wraps a sentence.</summary>
        public NmeaSentenceEventArgs(NmeaSentence sentence) => Sentence = sentence;

        /// <summary>The sentence.</summary>
        public NmeaSentence Sentence { get; }
    }

    /// <summary>One NMEA sentence such as "$GPRMC,...*hh"; construction never throws.</summary>
    public class NmeaSentence
    {
        internal readonly string[] Words;
        internal readonly string Error;

        /// <summary>Splits the text into words; checks the framing and, when present, the checksum.</summary>
        public NmeaSentence(string sentence)
        {
            Sentence = (sentence ?? "").Trim();
            string body = Sentence.StartsWith("$") ? Sentence.Substring(1) : null;
            if (body == null)
            {
                Error = "does not start with '$'";
                return;
            }
            int star = body.IndexOf('*'), sum = 0;
            if (star >= 0)
            {
                for (int i = 0; i < star; i++)
                {
                    sum ^= body[i];
                }
                string hex = body.Substring(star + 1);
                if (hex.Length != 2 || !int.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out int given) || given != sum)
                {
                    Error = "failed its checksum (expected " + sum.ToString("X2") + ")";
                }
                body = body.Substring(0, star);
            }
            Words = body.Split(',');
            if (Error == null && !Regex.IsMatch(Words[0], "^[A-Z0-9]{3,}$"))
            {
                Error = "has no valid address field";
            }
        }

        /// <summary>The sentence text.</summary>
        public string Sentence { get; }

        /// <summary>Type without the talker id ("RMC" for $GNRMC); "" for proprietary sentences.</summary>
        internal string Type => Words != null && Words[0].Length == 5 && Words[0][0] != 'P' ? Words[0].Substring(2) : "";

        internal string Word(int i) => i < Words.Length ? Words[i].Trim() : "";
    }

    /// <summary>Reads NMEA lines from a stream on a background thread and raises events for RMC, GGA,
    /// GLL and VTG from any talker. Events are raised on the reader thread; handler exceptions are ignored.</summary>
    public class NmeaInterpreter : IDisposable
    {
        private readonly Stream stream;
        private readonly object sync = new object();
        private Thread reader;
        private volatile int generation;
        private bool disposed;
        private volatile ExecutionState state = ExecutionState.Stopped;
        private Position lastPosition;
        private double lastCourse = double.NaN;
        private DateTime lastRmc;

        /// <summary>Raised when the first bytes arrive after a start.</summary>
        public event EventHandler Connected;

        /// <summary>Raised for unparsable input and stream failures.</summary>
        public event ExceptionEventHandler ExceptionOccurred;

        /// <summary>Raised for every well-formed sentence, before any other event for it.</summary>
        public event NmeaSentenceEventHandler SentenceReceived;

        /// <summary>Raised when a valid fix differs from the last one; time stamp in local time.</summary>
        public event PositionEventHandler PositionChanged;

        /// <summary>Raised when a valid course differs from the last one.</summary>
        public event AzimuthEventHandler BearingChanged;

        /// <summary>Keeps the stream (which may be null) for Start; never throws.</summary>
        public NmeaInterpreter(Stream stream) => this.stream = stream;

        /// <summary>The reader's state.</summary>
        public ExecutionState State => state;

        /// <summary>Starts the background reader; throws if disposed or if there is no readable stream.</summary>
        public void Start()
        {
            if (disposed)
            {
                throw new ObjectDisposedException(nameof(NmeaInterpreter));
            }
            if (stream == null || !stream.CanRead)
            {
                throw new IOException("There is no readable NMEA stream.");
            }
            StartReader();
        }

        /// <summary>Stops the reader without waiting; whatever it is still reading is dropped.</summary>
        public void Stop()
        {
            lock (sync)
            {
                generation++;
                reader = null;
                state = ExecutionState.Stopped;
            }
        }

        /// <summary>Stops, forgets the last fix, course and date, and starts again; never throws.</summary>
        public void Restart()
        {
            Stop();
            lastPosition = null;
            lastCourse = double.NaN;
            lastRmc = default;
            StartReader();
        }

        /// <summary>Starts reading again, keeping the last fix; never throws.</summary>
        public void Resume() => StartReader();

        /// <summary>Stops reading and closes the stream.</summary>
        public void Dispose()
        {
            if (!disposed)
            {
                Stop();
                disposed = true;
                try
                {
                    stream?.Dispose();
                }
                catch (Exception)
                {
                }
            }
        }

        private void StartReader()
        {
            lock (sync)
            {
                if (disposed || stream == null || reader != null)
                {
                    return;
                }
                reader = new Thread(ReadLoop) { IsBackground = true };
                state = ExecutionState.Running;
                reader.Start(++generation);
            }
        }

        private void ReadLoop(object arg)
        {
            int gen = (int)arg, n;
            byte[] buffer = new byte[512];
            StringBuilder line = new StringBuilder();
            bool connected = false;
            while (gen == generation)
            {
                try
                {
                    n = stream.Read(buffer, 0, buffer.Length);
                }
                catch (Exception ex)
                {
                    if (End(gen, ex is IOException ? ExecutionState.RestartNeeded : ExecutionState.StopNeeded))
                    {
                        SafeEvent.Raise(ExceptionOccurred, this, new ExceptionEventArgs(ex));
                    }
                    return;
                }
                if (n <= 0)
                {
                    End(gen, ExecutionState.RestartNeeded);
                    return;
                }
                if (!connected && gen == generation)
                {
                    connected = true;
                    SafeEvent.Raise(Connected, this, EventArgs.Empty);
                }
                for (int i = 0; i < n && gen == generation; i++)
                {
                    char c = (char)buffer[i];
                    if (c == '\r' || c == '\n')
                    {
                        Interpret(line.ToString());
                        line.Length = 0;
                    }
                    else if (line.Length < 1024)
                    {
                        line.Append(c);
                    }
                }
            }
        }

        /// <summary>Ends the current reader with the given state; false if it was already stopped.</summary>
        private bool End(int gen, ExecutionState value)
        {
            lock (sync)
            {
                if (gen != generation)
                {
                    return false;
                }
                state = value;
                reader = null;
                return true;
            }
        }

        private void Interpret(string text)
        {
            int dollar = text.IndexOf('$');
            text = (dollar > 0 ? text.Substring(dollar) : text).Trim();
            if (text.Length == 0)
            {
                return;
            }
            NmeaSentence s = new NmeaSentence(text);
            string name = "A $" + s.Words?[0] + " sentence ";
            if (s.Error != null)
            {
                Report((s.Words == null ? "A line " : name) + s.Error + ": " + text);
                return;
            }
            SafeEvent.Raise(SentenceReceived, this, new NmeaSentenceEventArgs(s));
            try
            {
                switch (s.Type)
                {
                    case "RMC":
                        if (s.Word(2) == "A" && s.Word(12) != "N")
                        {
                            Fix(s, 3, Stamp(s.Word(1), s.Word(9)));
                            Course(s.Word(8));
                        }
                        break;
                    case "GGA":
                        if (int.TryParse(s.Word(6), out int quality) && quality >= 1 && quality <= 8)
                        {
                            Fix(s, 2, Stamp(s.Word(1)));
                        }
                        break;
                    case "GLL":
                        if (s.Word(6) == "A" && s.Word(7) != "N")
                        {
                            Fix(s, 1, s.Word(5).Length > 0 ? Stamp(s.Word(5)) : DateTime.Now);
                        }
                        break;
                    case "VTG":
                        if (s.Word(2) == "T" && s.Word(9) != "N")
                        {
                            Course(s.Word(1));
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                Report(name + "contained invalid data (" + ex.Message + "): " + text);
            }
        }

        private void Report(string message) =>
            SafeEvent.Raise(ExceptionOccurred, this, new ExceptionEventArgs(new FormatException(message)));

        private void Fix(NmeaSentence s, int first, DateTime stamp)
        {
            double lat = Coordinate(s.Word(first), s.Word(first + 1), "N", "S", 90);
            double lon = Coordinate(s.Word(first + 2), s.Word(first + 3), "E", "W", 180);
            Position p = lastPosition;
            if (p == null || p.Latitude.DecimalDegrees != lat || p.Longitude.DecimalDegrees != lon)
            {
                lastPosition = p = new Position(new Latitude(lat), new Longitude(lon));
                SafeEvent.Raise(PositionChanged, this, new PositionEventArgs(p, stamp));
            }
        }

        private void Course(string word)
        {
            if (word.Length > 0)
            {
                double c = double.Parse(word, NumberStyles.Float, CultureInfo.InvariantCulture) % 360.0;
                c = c < 0 ? c + 360.0 : c;
                if (c != lastCourse)
                {
                    lastCourse = c;
                    SafeEvent.Raise(BearingChanged, this, new AzimuthEventArgs(new Azimuth(c)));
                }
            }
        }

        /// <summary>ddmm.mmmm or dddmm.mmmm plus hemisphere letter to signed decimal degrees.</summary>
        private static double Coordinate(string value, string hemisphere, string positive, string negative, double limit)
        {
            double v = double.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture);
            double deg = Math.Floor(v / 100.0), result = deg + (v - deg * 100.0) / 60.0;
            if (v < 0 || v - deg * 100.0 >= 60.0 || result > limit || (hemisphere != positive && hemisphere != negative))
            {
                throw new FormatException("bad coordinate " + value + "," + hemisphere);
            }
            return hemisphere == negative ? -result : result;
        }

        private static int Int(string s, int start) => int.Parse(s.Substring(start, 2), CultureInfo.InvariantCulture);

        /// <summary>UTC hhmmss.ss on the RMC date (date given) or on the day that puts it nearest the
        /// last RMC fix (else now), converted to local time.</summary>
        private DateTime Stamp(string hhmmss, string ddmmyy = null)
        {
            TimeSpan time = new TimeSpan(Int(hhmmss, 0), Int(hhmmss, 2), 0)
                + TimeSpan.FromSeconds(double.Parse(hhmmss.Substring(4), NumberStyles.Float, CultureInfo.InvariantCulture));
            DateTime reference = lastRmc != default ? lastRmc : DateTime.UtcNow, utc;
            if (ddmmyy != null && ddmmyy.Length == 6)
            {
                int yy = Int(ddmmyy, 4);
                utc = lastRmc = new DateTime(yy < 80 ? 2000 + yy : 1900 + yy, Int(ddmmyy, 2), Int(ddmmyy, 0), 0, 0, 0, DateTimeKind.Utc) + time;
            }
            else
            {
                utc = reference.Date + time;
                utc = utc - reference > TimeSpan.FromHours(12) ? utc.AddDays(-1) : reference - utc > TimeSpan.FromHours(12) ? utc.AddDays(1) : utc;
            }
            return DateTime.SpecifyKind(utc, DateTimeKind.Utc).ToLocalTime();
        }
    }
}
