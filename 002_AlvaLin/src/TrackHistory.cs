/*
 * Adds up distance moved since the last Reset, counting movement only in hops of more than 100 m,
 * and reports elapsed time. One lock guards all fields, so callbacks and readers on other threads
 * see consistent values.
 */
using System;
using GeoFramework;
using ZalleRex;

namespace AlvaLin
{
    public class TrackHistory
    {
        private DateTime trackStartTime;
        private TemporaryPosition lastPosition;
        private Distance distanceCovered;
        private Distance thresholdDistance = new Distance(100, DistanceUnit.Meters);

        private object mutexLock = new object();

        public TrackHistory()
        {
            this.Reset();
        }

        public void Reset()
        {
            lock (this.mutexLock)
            {
                this.lastPosition = null;
                this.trackStartTime = DateTime.Now;
                this.distanceCovered = new Distance(0, DistanceUnit.Meters);
            }
        }

        /// <summary>
        /// The first position after Reset is only stored as the anchor. A later position adds its
        /// distance and becomes the anchor only if it is more than 100 m away: fixes 60 m apart add
        /// nothing at the second and 120 m at the third.
        /// </summary>
        public void RecordPosition(TemporaryPosition position)
        {
            lock (this.mutexLock)
            {
                if (this.lastPosition != null)
                {
                    Distance distance = position.DistanceTo(this.lastPosition);
                    if (distance.IsGreaterThan(this.thresholdDistance))
                    {
                        this.distanceCovered = this.distanceCovered.Add(distance);
                        this.lastPosition = position;
                    }
                }
                else
                {
                    this.lastPosition = position;
                }
            }
        }

        public Distance GetDistanceCovered()
        {
            lock (this.mutexLock)
            {
                return distanceCovered;
            }
        }

        public TimeSpan TimeOnTrack()
        {
            lock (this.mutexLock)
            {
                return DateTime.Now.Subtract(this.trackStartTime);
            }
        }
    }
}
