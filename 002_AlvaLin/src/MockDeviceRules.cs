/*
 * Rules that replay NMEA sentences from a text file, reading once per second, and report invalid
 * timestamps so replayed fixes are never discarded for their age.
 */
using System;
using System.IO;
using GeoFramework.Gps.Emulators;
using ZalleRex;

namespace AlvaLin
{
    public class MockDeviceRules : DeviceRules
    {
        private static int instanceCount = 0;

        public override Stream CreateNMEAStream()
        {
            instanceCount += 1;

            // The file name comes from configuration and is resolved under the installation
            // directory; each call opens a new emulator and increments the static instanceCount.
            string fileName = LocalDirectoryManager.InstallationDirectory + "\\"
                + Config.GetInstance().GetConfig(Config.KEY_NMEA_REPLAY_FILE);

            TextFileEmulator emulator = new TextFileEmulator(fileName);
            emulator.ReadInterval = new TimeSpan(0, 0, 1);
            emulator.EndOfFileReached += new EventHandler(emulator_EndOfFileReached);
            emulator.EmulationExceptionOccurred += new GeoFramework.ExceptionEventHandler(emulator_EmulationExceptionOccurred);

            return emulator;
        }

        private void emulator_EmulationExceptionOccurred(object sender, GeoFramework.ExceptionEventArgs e)
        {
        }

        private void emulator_EndOfFileReached(object sender, EventArgs e)
        {
        }

        public override bool HasValidTimestamps()
        {
            return false;
        }
    }
}
