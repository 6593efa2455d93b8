/*
 * Wraps a device power notification as a message word and a flags word and reads them through bit
 * masks. The POWER_STATE masks test single bits of Flags, the PBT masks test bits of Message, and
 * a few combined constants are matched only by exact equality. The two transition checks split
 * transition messages into those whose flags include the on bit and those that do not, and
 * GetActiveFlagNames turns the flags into readable names.
 */
using System;
using System.Collections.Generic;

namespace SeldeTor
{
    public class DevicePowerEvent
    {
        /// <summary>
        /// Each POWER_STATE constant is one bit of Flags, so several can be set at once and each is
        /// tested with a bitwise AND.
        /// </summary>
        public const UInt32 POWER_STATE_ON         = 0x00010000;
        public const UInt32 POWER_STATE_OFF        = 0x00020000;
        public const UInt32 POWER_STATE_CRITICAL   = 0x00040000;
        public const UInt32 POWER_STATE_BOOT       = 0x00080000;
        public const UInt32 POWER_STATE_IDLE       = 0x00100000;
        public const UInt32 POWER_STATE_SUSPEND    = 0x00200000;
        public const UInt32 POWER_STATE_UNATTENDED = 0x00400000;
        public const UInt32 POWER_STATE_RESET      = 0x00800000;
        public const UInt32 POWER_STATE_USERIDLE   = 0x01000000;
        public const UInt32 POWER_STATE_PASSWORD   = 0x10000000;
        public const UInt32 VODAFONE_POWER_STATE_ON = 0x12010000; // unsure!!!
        /// <summary>
        /// Two distinct single bits add up to their bitwise OR, 0x10010000: the on bit plus the
        /// password bit.
        /// </summary>
        public const UInt32 VODAFONE_BACKLIGHT_OFF = POWER_STATE_ON + POWER_STATE_PASSWORD; // unsure!!!
        public const UInt32 VODAFONE_RESUMING = POWER_STATE_PASSWORD; // unsure!!!
        public const UInt32 VODAFONE_SUSPEND = POWER_STATE_SUSPEND;
        public const UInt32 VODAFONE_UNATTENDED = POWER_STATE_UNATTENDED;
        public const UInt32 VODAFONE_USERIDLE = POWER_STATE_USERIDLE; // unsure!!!
        public const UInt32 VODAFONE_SCREENOFF = POWER_STATE_IDLE; // unsure!!!

		/// <summary>
		/// These masks are tested against Message, not Flags.
		/// </summary>
		public const UInt32 PBT_TRANSITION        = 0x00000001;
		public const UInt32 PBT_RESUME            = 0x00000002;
		public const UInt32 PBT_POWERSTATUSCHANGE = 0x00000004;
		public const UInt32 PBT_POWERINFOCHANGE   = 0x00000008;
		public const UInt32 PBT_SUSPENDKEYPRESSED = 0x00000100;
		public const UInt32 PBT_OEMBASE           = 0x00010000;

		public UInt32 Flags;

        public UInt32 Message;

        public DevicePowerEvent(UInt32 Message, UInt32 Flags)
        {
            this.Message = Message;
            this.Flags = Flags;
        }

        /// <summary>
        /// Needs the transition bit in Message and the on bit in Flags, but Flags exactly equal to
        /// the on-plus-password combination is rejected first. E.g. Message 1 with Flags 0x00010000
        /// gives true; with Flags 0x10010000 it gives false although the on bit is set.
        /// </summary>
        public bool IsTransitionToOn()
        {
            if (Flags == VODAFONE_BACKLIGHT_OFF)
                return false;
            return (Message & PBT_TRANSITION) > 0 &&
                   (Flags & POWER_STATE_ON) != 0;
        }
        /// <summary>
        /// Not the exact complement of IsTransitionToOn: the on-plus-password combination makes
        /// both return false, and so does a message without the transition bit.
        /// </summary>
        public bool IsTransitionToNotOn()
        {
            return ((Message & PBT_TRANSITION) > 0 &&
                    (Flags & POWER_STATE_ON) == 0);
        }

        /// <summary>
        /// Adds one name per set mask in a fixed order, then bracketed labels for exact matches of
        /// the combined constants. E.g. Flags 0x12010000 yields POWER_STATE_ON,
        /// POWER_STATE_PASSWORD and [DEVICE POWER STATE ON]; set bits with no named mask are not
        /// listed.
        /// </summary>
        public List<string> GetActiveFlagNames()
        {
            List<string> flagNames=new List<string>();
            if ((Flags & POWER_STATE_ON) > 0)
                flagNames.Add("POWER_STATE_ON");
            if ((Flags & POWER_STATE_OFF) > 0)
                flagNames.Add("POWER_STATE_OFF");
            if ((Flags & POWER_STATE_CRITICAL) > 0)
                flagNames.Add("POWER_STATE_CRITICAL");
            if ((Flags & POWER_STATE_BOOT) > 0)
                flagNames.Add("POWER_STATE_BOOT");
            if ((Flags & POWER_STATE_IDLE) > 0)
                flagNames.Add("POWER_STATE_IDLE");
            if ((Flags & POWER_STATE_SUSPEND) > 0)
                flagNames.Add("POWER_STATE_SUSPEND");
            if ((Flags & POWER_STATE_UNATTENDED) > 0)
                flagNames.Add("POWER_STATE_UNATTENDED");
            if ((Flags & POWER_STATE_RESET) > 0)
                flagNames.Add("POWER_STATE_RESET");
            if ((Flags & POWER_STATE_USERIDLE) > 0)
                flagNames.Add("POWER_STATE_USERIDLE");
            if ((Flags & POWER_STATE_PASSWORD) > 0)
                flagNames.Add("POWER_STATE_PASSWORD");
            if (Flags == VODAFONE_POWER_STATE_ON)
                flagNames.Add("[DEVICE POWER STATE ON]");
            if (Flags == VODAFONE_BACKLIGHT_OFF)
                flagNames.Add("[DEVICE POWER BACKLIGHT OFF]");
            return flagNames;
        }
    }
}
