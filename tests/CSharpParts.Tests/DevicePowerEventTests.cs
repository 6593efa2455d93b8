/*
 * Checks how DevicePowerEvent reads a power message's event type and flag bits. It decides whether
 * the message is a transition to on or to a state other than on, and lists the flag names it
 * reports, in the expected order.
 */
using System.Collections.Generic;
using SeldeTor;
using Xunit;

namespace CSharpParts.Tests
{
    public class DevicePowerEventTests
    {
        [Fact]
        public void APowerMessageIsDecodedFromItsFlags()
        {
            DevicePowerEvent on = new DevicePowerEvent(DevicePowerEvent.PBT_TRANSITION, DevicePowerEvent.POWER_STATE_ON);
            Assert.True(on.IsTransitionToOn());
            Assert.False(on.IsTransitionToNotOn());
            // A message with only POWER_STATE_ON reports that one name and nothing else.
            Assert.Equal(new List<string> { "POWER_STATE_ON" }, on.GetActiveFlagNames());

            // Suspend and unattended together count as a transition away from on, and both names
            // are listed.
            DevicePowerEvent suspend = new DevicePowerEvent(DevicePowerEvent.PBT_TRANSITION,
                DevicePowerEvent.POWER_STATE_SUSPEND | DevicePowerEvent.POWER_STATE_UNATTENDED);
            Assert.False(suspend.IsTransitionToOn());
            Assert.True(suspend.IsTransitionToNotOn());
            Assert.Equal(new List<string> { "POWER_STATE_SUSPEND", "POWER_STATE_UNATTENDED" }, suspend.GetActiveFlagNames());

            // The backlight going off carries POWER_STATE_ON too, but is no transition to on.
            DevicePowerEvent backlightOff = new DevicePowerEvent(DevicePowerEvent.PBT_TRANSITION, DevicePowerEvent.VODAFONE_BACKLIGHT_OFF);
            Assert.False(backlightOff.IsTransitionToOn());
            // Besides the two state names, the backlight value reports a bracketed name of its
            // own, listed last.
            Assert.Equal(new List<string> { "POWER_STATE_ON", "POWER_STATE_PASSWORD", "[DEVICE POWER BACKLIGHT OFF]" }, backlightOff.GetActiveFlagNames());

            // Without the transition bit the message reports no transition either way.
            DevicePowerEvent resume = new DevicePowerEvent(DevicePowerEvent.PBT_RESUME, DevicePowerEvent.POWER_STATE_ON);
            Assert.False(resume.IsTransitionToOn());
            Assert.False(resume.IsTransitionToNotOn());
        }
    }
}
