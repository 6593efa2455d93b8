using System;
using System.IO;
using GeoFramework;
using GeoFramework.IO;

namespace AlvaLin
{
    #region Device Abstraction

    /// <summary>
    /// Default device rules: a live receiver whose time delta counts as stable at once and whose
    /// timestamps are valid.
    /// </summary>
    public class DeviceRules
    {
        /// <summary>
        /// Offset of satellite time minus device time, used when judging fix age.
        /// </summary>
        protected TimeSpan timeDelta = TimeSpan.Zero;

        public virtual void ResetDevice()
        {
            this.timeDelta = TimeSpan.Zero;
        }

        public virtual bool TimeDeltaStable()
        {
            return true;
        }

        public virtual void FixFoundCallback(PositionEventArgs e)
        {
        }

        public virtual bool HasValidTimestamps()
        {
            return true;
        }

        /// <summary>
        /// This version returns a GpsStream.  Subclasses should use different streams.
        /// </summary>
        public virtual Stream CreateNMEAStream()
        {
            return new GpsStream();
        }

        public TimeSpan GetTimeDelta()
        {
            return timeDelta;
        }

        /// <summary>
        /// The source the helper reads: an interpreter over CreateNMEAStream.
        /// </summary>
        internal virtual IGPSSource CreateSource()
        {
            return new NMEAInterpreterWrapper(this.CreateNMEAStream());
        }
    }

    /// <summary>
    /// Walks the built-in tour (TourGPSSource) instead of reading a device.
    /// </summary>
    public class TourDeviceRules : DeviceRules
    {
        internal override IGPSSource CreateSource()
        {
            return new TourGPSSource();
        }
    }


    public class EmptyDeviceRules : DeviceRules
    {
        
        public override Stream CreateNMEAStream()
        {
            return null;
        }

        public override bool HasValidTimestamps()
        {
            return false;
        }
    }


    /// <summary>
    /// Trusts the time delta only after more than two consecutive fixes whose offsets differ by
    /// under 1 second.
    /// </summary>
    public class HTCDeviceRules : DeviceRules
    {
        private int StableFixes;
        private int RequiredStableFixes;

        public HTCDeviceRules()
        {
            this.ResetDevice();
        }

        public override void ResetDevice()
        {
            base.ResetDevice();
            this.StableFixes = 0;
            this.RequiredStableFixes = 2;
        }

        public override void FixFoundCallback(PositionEventArgs e)
        {
            DateTime gpsTime = e.PositionTimeStamp;
            DateTime deviceTime = DateTime.Now;
            TimeSpan delta = gpsTime.Subtract(deviceTime);

            // A zero offset means no fix has been seen yet since the last reset.
            if (timeDelta.CompareTo(TimeSpan.Zero) == 0)
            {
                timeDelta = delta; // first sentence ?
            }
            else
            {
                // take the sentence into account it if it does not differ more than 1 sec from the last one
                if (Math.Abs(delta.Subtract(timeDelta).TotalMilliseconds) < 1000)
                {
                    this.StableFixes += 1;
                }
                else
                {
                    // An unstable fix starts the count of consecutive stable fixes again.
                    this.StableFixes = 0;
                }
                timeDelta = delta;
            }
        }

        public override bool TimeDeltaStable()
        {
            return this.StableFixes > this.RequiredStableFixes;
        }
    }
    #endregion
}
