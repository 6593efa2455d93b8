/*
 * Turns callbacks from a position source into filtered position updates and a coarse state machine
 * for the GPS link. Initialize stores a DeviceRules, subscribes to device failures, creates two
 * clocks and calls StartGps, which disposes any earlier source, resets the rules and starts the
 * source the rules create. That source calls back into the GPS_ handlers. Fixes only calibrate the
 * rules until their time delta is stable; after that they pass an adaptive age limit and a
 * one-second throttle before being recorded and published. A ten-second timer reports
 * NoGPSDeviceFound when sentences stop, and Wifi locations are taken only while no GPS fix is
 * current.
 */
using System;
using System.Threading;
using GeoFramework;
using GeoFramework.Gps.Nmea;
using GeoFramework.IO;
using ZalleRex;

namespace AlvaLin
{
    /// <summary>
    /// Raised with the snapshot from GetPosition after a published GPS fix, or with the caller's
    /// own arguments for an accepted Wifi location.
    /// </summary>
    public delegate void GPSPositionUpdateHandler(GPSHelperEventArgs currentGPSData);

    public interface IGPSHelper
    {
        event GPSPositionUpdateHandler GpsPositionUpdate;
        event GPSStateChangedHandler GPSStateChanged;

        void Initialize(DeviceRules gpsDevice);
        void StartGps();

        /// <summary>
        /// Stops the GPS operation but does not kill the underlying subsystem
        /// </summary>
        void StopGps();

        /// <summary>
        /// Kills the GPS operation by shutting down the underlying subsystem
        /// </summary>
        void KillGps();
        GPSHelperEventArgs GetPosition();
        GeoFramework.Azimuth GetBearing();

        void NotifyEnvironment();
        void AlternativeLocation(GPSHelperEventArgs location);
        long GetSentenceWatch();
        void ResetTrackHistory();

        GPSState State { get; }
        TrackHistory GetTrackHistory();
    }


    /// <summary>
    /// Snapshot of bearing, position, method and track history for update listeners; the
    /// three-argument constructor sets Method.Unknown.
    /// </summary>
    public class GPSHelperEventArgs : EventArgs
    {
        private Azimuth azimuth;
        private TemporaryPosition position = null;
        private Method method;
        private TrackHistory history;

        public Azimuth Azimuth
        {
            get
            {
                return this.azimuth;
            }
        }

        public TemporaryPosition Position
        {
            get
            {
                return this.position;
            }
        }

        public Method Method
        {
            get
            {
                return this.method;
            }
        }

        public TrackHistory History
        {
            get
            {
                return this.history;
            }
        }

        public GPSHelperEventArgs(Azimuth azimuth, TemporaryPosition position, TrackHistory history)
        {
            this.azimuth = azimuth;
            this.position = position;
            this.method = Method.Unknown;
            this.history = history;
        }

        public GPSHelperEventArgs(Azimuth azimuth,
                                  TemporaryPosition position,
                                  Method method,
                                  TrackHistory history)
        {
            this.azimuth = azimuth;
            this.position = position;
            this.method = method;
            this.history = history;
        }
    }

    public delegate void GPSStateChangedHandler(GPSStateEventArgs state);

    public enum GPSState
    {
        Uninitialized,
        Initializing,
        NoGPSDeviceFound,
        Searching,
        OK,
        Error
    }

    public class GPSStateEventArgs : EventArgs
    {
        private GPSState state;

        public GPSState State
        {
            get
            {
                return this.state;
            }
        }

        public GPSStateEventArgs(GPSState state)
        {
            this.state = state;
        }
    }

    public class GPSHelper : IGPSHelper
    {
        private GPSPositionUpdateHandler gpsPositionUpdate;
        public event GPSPositionUpdateHandler GpsPositionUpdate
        {
            // With the Synchronized attribute, add and remove lock on the helper instance, so
            // subscriptions from different threads do not lose handlers.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                gpsPositionUpdate += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                gpsPositionUpdate -= value;
            }
        }

        private GPSStateChangedHandler gpsStateChanged;
        public event GPSStateChangedHandler GPSStateChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                gpsStateChanged += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                gpsStateChanged -= value;
            }
        }

        /// <summary>
        /// Transitions go through ChangeState, which also raises GPSStateChanged on whichever
        /// thread caused the change: the caller, a source callback or the sanity timer.
        /// </summary>
        private GPSState currentState = GPSState.Uninitialized;
        public GPSState State
        {
            get
            {
                return this.currentState;
            }
        }

        /// <summary>
        /// Source created by the current rules; it is null once StopGps has run.
        /// </summary>
        private IGPSSource interpreter;
        private TrackHistory trackHistory;
        private DeviceRules gpsDevice;
        private Position currentPosition;
        private Position previousPosition;
        private Method currentMethod;
        private Method previousMethod;
        /// <summary>
        /// Snapshot returned by GetPosition; null means it is rebuilt on the next call. It is
        /// cleared whenever the position changes or NotifyEnvironment is called.
        /// </summary>
        private GPSHelperEventArgs validPositionCache;

        /// <summary>
        /// watch measures time since the last published GPS fix; sentenceWatch measures time since
        /// the last sentence, and sentenceDT keeps the previous such interval.
        /// </summary>
        private HighResolutionClock watch;
        private HighResolutionClock sentenceWatch;
        private long sentenceDT=0;
        
        /// <summary>
        /// stableBearingsCount counts consecutive bearings within bearingWindow degrees of the one
        /// before; currentBearing changes only once three in a row have been seen.
        /// </summary>
        private int stableBearingsCount = 0;
        private Azimuth currentBearing;
        private Azimuth lastBearing;

        private Timer sanityCheck;

        private TextFileListener NMEArecorder = null;

        private int sanitycounter;

        /// <summary>
        /// Calls to a method marked Conditional("DEBUG") are dropped from builds without the DEBUG
        /// symbol.
        /// </summary>
        [System.Diagnostics.Conditional("DEBUG")]
        private void InitNMEALogger()
        {
            this.NMEArecorder = new TextFileListener("NMEA.log");
        }

        [System.Diagnostics.Conditional("DEBUG")]
        private void LogSentence(string s)
        {
            this.NMEArecorder.WriteLine(s);
        }

        private static double bearingWindow = 30.0;
        private bool checkNMEASentenceAge = true;
        /// <summary>
        /// Age limits in milliseconds for DiscardPosition; currentDiscard starts at defaultDiscard
        /// on every StartGps and moves in 500 ms steps between lowestDiscard and highestDiscard.
        /// </summary>
        private int defaultDiscard = 2000;
        private int lowestDiscard = 500;
        private int highestDiscard = 15000;
        private int currentDiscard = 2000;
        

        public GPSHelper()
        {
            this.currentState = GPSState.Uninitialized;
        }
        #region State Management

        /// <summary>
        /// The event is raised even when the state does not change, so listeners see OK again for
        /// every published fix.
        /// </summary>
        private void ChangeState(GPSState state)
        {
            this.currentState = state;

            if (this.gpsStateChanged != null)
            {
                this.gpsStateChanged(new GPSStateEventArgs(state));
            }
        }

        #endregion

        #region Initialization

        /// <summary>
        /// The watches are created before StartGps, so events arriving during start can use them.
        /// </summary>
        public void Initialize(DeviceRules gpsDevice)
        {
            this.ChangeState(GPSState.Initializing);

            this.gpsDevice = gpsDevice;
            
            // Failures and detection errors come from the framework's static Devices class,
            // independent of the source started below.
            Devices.DeviceDetectionExceptionOccurred += new ExceptionEventHandler(GPS_ExceptionOccurred);
            Devices.DeviceFailure += new DeviceEventHandler(GPS_DeviceFailure);
            this.watch = new HighResolutionClock();
            this.sentenceWatch = new HighResolutionClock();
            this.StartGps(gpsDevice);
            // The timer first fires after 10 s and then every 10 s on a thread-pool thread, with
            // this helper passed as its state.
            sanityCheck = new Timer(new TimerCallback(this.sanityCheck_Tick), this, 10000, 10000);
        }
        #endregion

        #region GPS Control

        public void StartGps()
        {
            // No shown code sets the state back to Uninitialized, so this only rejects a start
            // before Initialize has supplied DeviceRules.
            if (this.currentState == GPSState.Uninitialized)
            {
                throw new Exception("GPSHelper Object must be initialized to call this Method.");
            }

            this.StartGps(this.gpsDevice);
        }

        public void ResetTrackHistory()
        {
            if (trackHistory != null)
            {
                trackHistory.Reset();
            }
        }

        /// <summary>
        /// StopGps must run first so the old source is disposed before the new one is created, and
        /// ResetDevice clears the time-delta calibration so fixes from the new source are not
        /// evaluated until it stabilizes again. Cache, position and bearing are cleared after the
        /// new source is started.
        /// </summary>
        public void StartGps(DeviceRules gpsDevice)
        {
            this.currentDiscard = defaultDiscard;
            this.ChangeState(GPSState.Searching);

            this.gpsDevice = gpsDevice;
          
            this.StopGps();
          
            gpsDevice.ResetDevice();
            this.StartInterpreter();

            this.validPositionCache = null;
            currentPosition = null;
            currentBearing = Azimuth.North;
        }

        /// <summary>
        /// The field is set to null so that the sanity timer and a later StopGps skip the disposed
        /// source.
        /// </summary>
        public void StopGps()
        {
            if (this.interpreter != null)
            {
                this.interpreter.Stop();
                this.interpreter.Dispose();
                this.interpreter = null;
            }
        }
        /// <summary>
        /// Does the same as StopGps here.
        /// </summary>
        public void KillGps()
        {
            this.StopGps();
        }

        /// <summary>
        /// A failing Start sets the state to Error, but the source stays assigned and registered,
        /// so a later StopGps still stops and disposes it.
        /// </summary>
        private void StartInterpreter()
        {
            this.interpreter = gpsDevice.CreateSource();

            this.interpreter.Register(this);

            try
            {
                this.interpreter.Start();
            }
            catch (Exception)
            {
                this.ChangeState(GPSState.Error);
            }
        }

        #endregion
        #region GPSHelper State Management
        /// <summary>
        /// The source gets its own recovery check first. Then, only in Searching or OK, a gap of
        /// more than 10000 ms since the last sentence moves the state to NoGPSDeviceFound.
        /// </summary>
        private void sanityCheck_Tick(object state)
        {
            
            GPSHelper instance = state as GPSHelper;
            sanitycounter++;
            if (this.interpreter != null)
            {
                this.interpreter.DoSanityCheck();

            }
            if (instance.currentState != GPSState.Uninitialized
                && instance.currentState != GPSState.Initializing
                && instance.currentState != GPSState.NoGPSDeviceFound
                && instance.currentState != GPSState.Error)
            {
                if (instance.sentenceWatch.ReadWatch() > 10000)
                {
                    instance.ChangeState(GPSState.NoGPSDeviceFound);
                }
            }
        }
        #endregion
        #region GPS Event handlers

        public void GPS_DeviceFailure(object sender, DeviceEventArgs e)
        {
            this.ChangeState(GPSState.NoGPSDeviceFound);
        }

        public void GPS_Connected(object sender, EventArgs e)
        {
            
        }

        /// <summary>
        /// An exception whose message starts with "A $GPGGA" counts as a received sentence, so it
        /// keeps the sanity check from reporting NoGPSDeviceFound.
        /// </summary>
        public void GPS_ExceptionOccurred(object sender, ExceptionEventArgs e)
        {
            if (e.Exception.Message.StartsWith("A $GPGGA"))
            {
                this.ResetSentenceWatch();
            }
        }

        /// <summary>
        /// A sentence brings the state back from NoGPSDeviceFound to Searching; the state returns
        /// to OK only when a fix is published.
        /// </summary>
        public void GPS_SentenceReceived(object sender, NmeaSentenceEventArgs e)
        {
            if (this.State == GPSState.NoGPSDeviceFound)
            {
                this.ChangeState(GPSState.Searching);
            }
           
           ResetSentenceWatch();
            
        }

        /// <summary>
        /// The interval since the previous sentence is saved for GetSentenceWatch before the clock
        /// restarts. If calibration is done and the state is OK, but no fix has been published for
        /// at least 60000 ms while sentences arrive, the state drops back to Searching.
        /// </summary>
        private void ResetSentenceWatch()
        {
            sentenceDT=sentenceWatch.ReadWatch();
            sentenceWatch.StartWatch();
            if(this.gpsDevice.TimeDeltaStable() && this.currentState == GPSState.OK && this.watch.ReadWatch()>=60000)
            {
                this.ChangeState(GPSState.Searching);
            }
            
        }

        public TrackHistory GetTrackHistory()
        {
            return this.trackHistory;
        }

        public long GetSentenceWatch()
        {
            return sentenceDT;
        }
        public void GPS_PositionChanged(object sender, PositionEventArgs e)
        {
            if (trackHistory == null)
            {
                trackHistory = new TrackHistory();
            }
            // Any exception from the steps below is caught and ignored, and fields already set
            // keep their new values.
            try
            {
                // Current and previous values shift for every fix, including discarded ones and
                // calibration-only ones, so previousPosition is the last fix seen, not the last
                // one published.
                this.previousPosition = this.currentPosition;
                this.previousMethod = this.currentMethod;
                this.currentPosition = e.Position;
                this.currentMethod = Method.GPS;

                /*
                 * Es kann vorkommen, dass das GPS-Modul noch keine Time-Deltas berechnen kann. 
                 * In diesem Fall soll der letzte Fix NICHT ausgewertet.
                 */
                if (gpsDevice.TimeDeltaStable())
                {
                    if (!this.DiscardPosition(e))
                    {
                            // Each kept fix tightens the limit by 500 ms down to 500 ms: starting
                            // at 2000 it goes to 1500, 1000 and 500, then stays there.
                            if (this.currentDiscard > this.lowestDiscard)
                            {
                                this.currentDiscard -= 500;
                            }

                            // A fix is published only if it differs from the previous fix seen and
                            // more than 1000 ms have passed since the last publication; otherwise
                            // it stays current but is not recorded.
                            if (!GeoHelper.ValueEquals(previousPosition, currentPosition) && this.watch.ReadWatch() > 1000)
                            {
                                // Clearing the cache makes GetPosition build a fresh snapshot from
                                // the new fix, and that same snapshot is recorded and sent to
                                // listeners.
                                this.validPositionCache = null;

                                this.trackHistory.RecordPosition(this.GetPosition().Position);

                                if (this.gpsPositionUpdate != null)
                                {
                                    this.gpsPositionUpdate(this.GetPosition());
                                }

                                this.ChangeState(GPSState.OK);
                                // Restarting the clock measures the one-second throttle and the 60
                                // s check in ResetSentenceWatch from this publication.
                                this.watch.StartWatch();
                            }
                    }
                    else
                    {
                        // Each discarded fix loosens the limit by 500 ms up to 15000 ms, so fixes
                        // whose age drifts steadily are accepted in the end.
                        if (this.currentDiscard < this.highestDiscard)
                        {
                            this.currentDiscard += 500;
                        }
                    }

                }
                else
                {
                    // Until the rules report a stable delta, a fix only updates their time-delta
                    // calibration.
                    this.gpsDevice.FixFoundCallback(e);
                }


            }
            catch (Exception)
            {

            }
        }
        #endregion

        /// <summary>
        /// Compares a fix's age with the calibrated offset between GPS and device clocks. With a
        /// delta of -3000 ms and a fix 4500 ms behind now, dt = |4500 - 3000| = 1500, which is kept
        /// under the default 2000; a fix 5500 ms behind gives 2500 and is dropped. Rules without
        /// valid timestamps leave dt at 0, so no fix is dropped.
        /// </summary>
        private bool DiscardPosition(PositionEventArgs e)
        {
        	double dt = 0.0;
        	
			if (this.gpsDevice.HasValidTimestamps()) {
                TimeSpan timestampAge = e.PositionTimeStamp.Subtract(DateTime.Now);
                dt = Math.Abs(Math.Abs(timestampAge.TotalMilliseconds) - Math.Abs(this.gpsDevice.GetTimeDelta().TotalMilliseconds));
            }
            
            return dt > this.currentDiscard;
        }

        /// <summary>
        /// Bearings are ignored until calibration is done. IEEERemainder folds the difference into
        /// -180..180, so 350 after 10 gives -20 and falls inside the 30 degree window. lastBearing
        /// always follows the latest reading.
        /// </summary>
        public void GPS_BearingChanged(object sender, AzimuthEventArgs e)
        {
            if (this.gpsDevice.TimeDeltaStable())
            {
                if (Math.Abs(Math.IEEERemainder(e.Azimuth.DecimalDegrees - this.lastBearing.DecimalDegrees, 360)) < bearingWindow)
                {
                    this.stableBearingsCount += 1;
                    if (this.stableBearingsCount >= 3)
                    {
                        this.currentBearing = e.Azimuth;
                    }
                }
                else
                {
                    this.stableBearingsCount = 0;
                }

                this.lastBearing = e.Azimuth;
            }
        }

        public Azimuth GetBearing()
        {
            return this.currentBearing;
        }

        /// <summary>
        /// Returns the cached snapshot if there is one; otherwise it builds and caches one from the
        /// current position, bearing and method. With no position yet, it returns a new placeholder
        /// (azimuth 0, TemporaryPosition(false), Method.Unknown) and caches nothing.
        /// </summary>
        public GPSHelperEventArgs GetPosition()
        {
            GPSHelperEventArgs currentPositionData = new GPSHelperEventArgs(new Azimuth(0),
                                                                            new TemporaryPosition(false),
                                                                            this.trackHistory);

            if (this.validPositionCache != null)
            {
                currentPositionData = this.validPositionCache;
            }
            else
            {
                if (this.currentPosition != null)
                {
                    this.validPositionCache = new GPSHelperEventArgs(this.GetBearing(),
                                                                     new TemporaryPosition(this.currentPosition),
                                                                     this.currentMethod, 
                                                                     this.trackHistory);
                    currentPositionData = this.validPositionCache;
                }
            }

            return currentPositionData;
        }

        public DeviceRules GetCurrentDeviceRules()
        {
            return this.gpsDevice;
        }

        /// <summary>
        /// Only drops the cached snapshot, so the next GetPosition rebuilds it from the current
        /// bearing and position.
        /// </summary>
        public void NotifyEnvironment()
        {
            this.validPositionCache = null;
        }

        /// <summary>
        /// Accepts only a Wifi location, and only when there is no current position or the current
        /// one did not come from GPS. Accepting it shifts current values to previous, clears the
        /// cache and passes the caller's arguments to listeners; trackHistory, state and clocks are
        /// not touched.
        /// </summary>
        public void AlternativeLocation(GPSHelperEventArgs loc)
        {
            bool accept = true;
            if (this.currentPosition != null)
            {
                accept = this.currentMethod != Method.GPS;
            }

            if (accept && loc.Method == Method.Wifi)
            {
                this.previousMethod = this.currentMethod;
                this.previousPosition = this.currentPosition;
                this.lastBearing = this.currentBearing;
                this.currentPosition = loc.Position as Position;
                this.currentMethod = loc.Method;
                this.currentBearing = loc.Azimuth;
                this.validPositionCache = null;

                if (this.gpsPositionUpdate != null)
                {
                    this.gpsPositionUpdate(loc);
                }
            }
        }
    }

    public enum Method
    {
        GPS,
        Wifi,
        Phone,
        Unknown
    }
}
