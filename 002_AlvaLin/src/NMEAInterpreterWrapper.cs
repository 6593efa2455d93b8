/*
 * Adapts a GeoFramework NmeaInterpreter over the given stream to IGPSSource, forwarding each
 * interpreter event unchanged to the matching GPS_ handler of the registered GPSHelper. Register
 * has to come before Start, because the handlers call listener.
 */
using System.IO;
using GeoFramework;
using GeoFramework.Gps;
using GeoFramework.Gps.Nmea;

namespace AlvaLin
{
    internal class NMEAInterpreterWrapper : IGPSSource
    {
        private NmeaInterpreter interpreter;
        private GPSHelper listener;
        private bool running = false;

        public NMEAInterpreterWrapper(Stream nmeaStream)
        {
            this.interpreter = new NmeaInterpreter(nmeaStream);
        }

        private void interpreter_BearingChanged(object sender, AzimuthEventArgs e)
        {
            this.listener.GPS_BearingChanged(sender, e);
        }

        private void interpreter_PositionChanged(object sender, PositionEventArgs e)
        {
            this.listener.GPS_PositionChanged(sender, e);
        }

        private void interpreter_SentenceReceived(object sender, NmeaSentenceEventArgs e)
        {
            this.listener.GPS_SentenceReceived(sender, e);
        }

        private void interpreter_ExceptionOccurred(object sender, ExceptionEventArgs e)
        {
            this.listener.GPS_ExceptionOccurred(sender, e);
        }

        private void interpreter_Connected(object sender, System.EventArgs e)
        {
            this.listener.GPS_Connected(sender, e);
        }

        #region IGPSSource Members

        /// <summary>
        /// GPSHelper calls this once per wrapper, right after creating it and before Start.
        /// </summary>
        public void Register(GPSHelper listener)
        {
            this.listener = listener;

            this.interpreter.Connected += new System.EventHandler(this.interpreter_Connected);
            this.interpreter.ExceptionOccurred += new ExceptionEventHandler(this.interpreter_ExceptionOccurred);
            this.interpreter.SentenceReceived += new NmeaSentenceEventHandler(this.interpreter_SentenceReceived);
            this.interpreter.PositionChanged += new PositionEventHandler(this.interpreter_PositionChanged);
            this.interpreter.BearingChanged += new AzimuthEventHandler(this.interpreter_BearingChanged);
        }

        /// <summary>
        /// running is set only after the interpreter's Start returns, so a Start that throws leaves
        /// DoSanityCheck inactive.
        /// </summary>
        public void Start()
        {
            this.interpreter.Start();
            this.running = true;
        }

        public void Stop()
        {
            this.running = false;
            this.interpreter.Stop();
        }

        /// <summary>
        /// Called from the helper's ten-second timer. While running, an interpreter in
        /// RestartNeeded is restarted and one in StopNeeded is resumed; after Stop, running is
        /// false and neither happens.
        /// </summary>
        public void DoSanityCheck()
        {
            if (this.interpreter != null)
            {
                if (this.running && this.interpreter.State == ExecutionState.RestartNeeded)
                {
                    this.interpreter.Restart();
                }
                if (this.running && this.interpreter.State == ExecutionState.StopNeeded)
                {
                    this.interpreter.Resume();
                }
            }
        }

        #endregion

        public ExecutionState GetState()
        {
            return this.interpreter.State;
        }

        public void Dispose()
        {
            this.interpreter.Dispose();
        }
    }
}
