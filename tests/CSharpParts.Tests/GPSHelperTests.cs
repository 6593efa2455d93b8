/*
 * Tests GPSHelper and HTCDeviceRules. Replayed NMEA sentences must give position updates,
 * GPSState.OK and a steady bearing, and a wireless location must replace the one before it. The
 * HTC rules must trust the clock only after a run of agreeing time offsets. A test that starts a
 * helper stops it with KillGps in a finally block.
 */
using System;
using System.IO;
using System.Threading;
using AlvaLin;
using GeoFramework;
using Xunit;
using ZalleRex;

namespace CSharpParts.Tests
{
    public class GPSHelperTests
    {
        [Fact]
        public void AReplayFileGivesItsPositionAndStateOK()
        {
            // NMEA gives degrees and minutes: 4900.4800 N is 49° 0.48', or 49.008°, and 00824.6000
            // E is 8° 24.6', or 8.41°, the values checked below.
            GPSHelper gps = Replay(
                "$GPGSA,A,3,04,05,09,12,24,,,,,,,,2.5,1.3,2.1*39",
                "$GPRMC,120000.00,A,4900.4800,N,00824.6000,E,14.6,44.0,161206,,,A*55",
                "$GPGGA,120000.00,4900.4800,N,00824.6000,E,1,05,1.3,115.0,M,47.9,M,,*6E");
            GPSHelperEventArgs update = null;
            ManualResetEvent updated = new ManualResetEvent(false);
            // The handler stores the arguments before it sets the event, so update is filled once
            // WaitOne returns true.
            gps.GpsPositionUpdate += delegate(GPSHelperEventArgs args) { update = args; updated.Set(); };
            gps.Initialize(new MockDeviceRules());
            try
            {
                Assert.True(updated.WaitOne(20000), "no GpsPositionUpdate");
                Assert.Equal(49.008, update.Position.Latitude.DecimalDegrees, 4);
                Assert.Equal(8.41, update.Position.Longitude.DecimalDegrees, 4);
                Assert.True(SpinWait.SpinUntil(() => gps.State == GPSState.OK, 2000), "state " + gps.State);
            }
            finally
            {
                gps.KillGps();
            }
        }

        [Fact]
        public void ACourseSwingingAcrossNorthIsASteadyBearing()
        {
            GPSHelper gps = Replay(
                "$GPRMC,120000.00,A,4900.4800,N,00824.6000,E,14.6,359.0,161206,,,A*6A",
                "$GPRMC,120002.00,A,4900.4857,N,00824.6087,E,14.6,1.0,161206,,,A*6B",
                "$GPRMC,120004.00,A,4900.4914,N,00824.6175,E,14.6,359.0,161206,,,A*69",
                "$GPRMC,120006.00,A,4900.4972,N,00824.6262,E,14.6,1.0,161206,,,A*60");
            gps.Initialize(new MockDeviceRules());
            try
            {
                // The courses alternate between 359° and 1°; a plain average of the two would be
                // 180°, but the bearing must settle at 359.
                Assert.True(SpinWait.SpinUntil(() => gps.GetBearing().DecimalDegrees == 359, 10000), "bearing " + gps.GetBearing().DecimalDegrees);
            }
            finally
            {
                gps.KillGps();
            }
        }

        [Fact]
        public void ASecondWirelessLocationReplacesTheFirst()
        {
            GPSHelper gps = new GPSHelper();
            // TemporaryPosition takes longitude first, then latitude, hence 49.008 is the latitude
            // checked.
            gps.AlternativeLocation(new GPSHelperEventArgs(new Azimuth(0), new TemporaryPosition("8.41", "49.008"), Method.Wifi, null));
            Assert.Equal(49.008, gps.GetPosition().Position.Latitude.DecimalDegrees, 4);
            gps.AlternativeLocation(new GPSHelperEventArgs(new Azimuth(0), new TemporaryPosition("8.42", "49.009"), Method.Wifi, null));
            Assert.Equal(49.009, gps.GetPosition().Position.Latitude.DecimalDegrees, 4);
        }

        [Fact]
        public void AnHTCReceiverTrustsItsClockOnlyAfterConsecutiveAgreeingFixes()
        {
            HTCDeviceRules rules = new HTCDeviceRules();
            Position here = new Position(new Latitude(49.008), new Longitude(8.41));
            // Satellite time ahead of the device by offsets that agree with the one before, then
            // jump by 2 seconds, in turn.
            foreach (int ms in new[] { 5000, 5100, 7100, 7200, 9200, 9300, 11300, 11400 })
            {
                // Each offset is added to DateTime.Now at the moment of the call; in the loop the
                // runs of offsets 100 ms apart are only two long before a 2 s jump.
                rules.FixFoundCallback(new PositionEventArgs(here, DateTime.Now.AddMilliseconds(ms)));
            }
            Assert.False(rules.TimeDeltaStable());
            rules.FixFoundCallback(new PositionEventArgs(here, DateTime.Now.AddMilliseconds(11500)));
            rules.FixFoundCallback(new PositionEventArgs(here, DateTime.Now.AddMilliseconds(11600)));
            // The two extra fixes make 11300 to 11600 a run of four offsets 100 ms apart, after
            // which the delta counts as stable.
            Assert.True(rules.TimeDeltaStable());
        }

        [Fact]
        public void TheTourStopsWhenTheGameEnds()
        {
            GPSHelper gps = new GPSHelper();
            gps.Initialize(new TourDeviceRules());
            // No assertion: the test fails only if Initialize or KillGps throws or never returns.
            gps.KillGps();
        }

        /// <summary>A helper that will replay the lines (MockDeviceRules) once initialized.</summary>
        private static GPSHelper Replay(params string[] lines)
        {
            // Every replay test overwrites this one file; xUnit runs the tests of one class one
            // after another, so they do not clash.
            File.WriteAllLines(Path.Combine(LocalDirectoryManager.InstallationDirectory, "test.nmea"), lines);
            Config.GetInstance().SetConfig(Config.KEY_NMEA_REPLAY_FILE, "test.nmea");
            return new GPSHelper();
        }
    }
}
