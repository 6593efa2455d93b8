using System.IO;
using System.Threading;
using AlvaLin;
using Xunit;
using ZalleRex;

namespace CSharpParts.Tests
{
    public class GPSHelperTests
    {
        [Fact]
        public void AReplayFileGivesItsPositionAndStateOK()
        {
            File.WriteAllLines(Path.Combine(LocalDirectoryManager.InstallationDirectory, "test.nmea"), new[]
            {
                "$GPGSA,A,3,04,05,09,12,24,,,,,,,,2.5,1.3,2.1*39",
                "$GPRMC,120000.00,A,4900.4800,N,00824.6000,E,14.6,44.0,161206,,,A*55",
                "$GPGGA,120000.00,4900.4800,N,00824.6000,E,1,05,1.3,115.0,M,47.9,M,,*6E",
            });
            Config.GetInstance().SetConfig(Config.KEY_NMEA_REPLAY_FILE, "test.nmea");

            GPSHelper gps = new GPSHelper();
            GPSHelperEventArgs update = null;
            ManualResetEvent updated = new ManualResetEvent(false);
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
    }
}
