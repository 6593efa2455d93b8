/*
 * Simulated source that needs no device: a timer moves a position around a fixed loop of waypoints
 * in 25 m steps and calls the registered GPSHelper directly.
 */
using System.Collections.Generic;
using System.Threading;
using GeoFramework;
using GeoFramework.Gps.Nmea;

namespace AlvaLin
{
    public class TourGPSSource : IGPSSource
    {
        private Timer workerThreadTimer;
        private GPSHelper listener;
        private Position currentPosition;
        private LinkedList<Position> legs;
        private IEnumerator<Position> legEnumerator;

        private Distance stepwidth = new Distance(25, DistanceUnit.Meters);

        public TourGPSSource()
        {
        }

        #region IGPSSource Members

        public void Start()
        {
            this.legs = new LinkedList<Position>();

            // The start point lies away from both waypoints, so the first steps walk toward the
            // first waypoint.
            this.currentPosition = new Position(new Latitude(48.247381), new Longitude(12.256119));
            this.legs.AddLast(new Position(new Latitude(48.12852), new Longitude(11.596264)));
            this.legs.AddLast(new Position(new Latitude(48.12852), new Longitude(11.58)   ));

            legEnumerator = this.legs.GetEnumerator();
            // The enumerator is advanced once so that Current holds a waypoint before the timer
            // runs.
            this.NextLeg();

            // The first step comes after 1 s and then every 3 s, on a thread-pool thread.
            this.workerThreadTimer = new Timer(new TimerCallback(this.Step), null, 1000, 3000);
        }

        /// <summary>
        /// Stop disposes the timer; the helper's Dispose that follows disposes it again, which is
        /// harmless.
        /// </summary>
        public void Stop()
        {
            this.workerThreadTimer.Change(Timeout.Infinite, Timeout.Infinite);
            this.workerThreadTimer.Dispose();
        }

        public void Dispose()
        {
            this.workerThreadTimer.Dispose();
        }

        public void Register(GPSHelper listener)
        {
            this.listener = listener;
        }
        #endregion

        /// <summary>
        /// Each tick reports the fixed sentence first, which resets the helper's sentence clock,
        /// then reports the moved position as a fix.
        /// </summary>
        private void Step(object state)
        {
            NmeaSentence sentence = new NmeaSentence("$GPGGA,184624.377,5143.7441,N,00028.2575,E,1,04,3,1.0,M,0.0,M,000,0000*40");
            NmeaSentenceEventArgs sentenceArgs = new NmeaSentenceEventArgs(sentence);
            listener.GPS_SentenceReceived(this, sentenceArgs);

            this.Move();

            PositionEventArgs positionArgs = new PositionEventArgs(this.currentPosition);
            this.listener.GPS_PositionChanged(this, positionArgs);
        }

        /// <summary>
        /// Within 25 m of the target, a step only switches to the next waypoint and does not move;
        /// otherwise it moves exactly 25 m toward the target, so the position turns up to 25 m
        /// short of each waypoint.
        /// </summary>
        private void Move()
        {
            Position nextPosition = this.legEnumerator.Current;
            if (nextPosition.DistanceTo(currentPosition).IsLessThan(stepwidth))
            {
                this.NextLeg();
            }
            else
            {
                currentPosition = currentPosition.TranslateTo(currentPosition.BearingTo(nextPosition),
                                                                  stepwidth);
            }
        }
        /// <summary>
        /// After the last waypoint a new enumerator starts again at the first, so the tour loops
        /// without end.
        /// </summary>
        private void NextLeg()
        {
            if (!this.legEnumerator.MoveNext())
            {
                this.legEnumerator = this.legs.GetEnumerator();
                this.legEnumerator.MoveNext();
            }
        }


        public void DoSanityCheck()
        {
        }
    }
}
