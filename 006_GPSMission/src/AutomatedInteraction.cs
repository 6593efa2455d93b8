/*
 * Counts gold the player gets from heaps it picked up itself. AutoPickupGold asks the world server
 * to pick up a heap within 40 meters and adds its count to the expected gold. AutoReceive compares
 * each inventory snapshot with the previous one and reports a rise, but only while gold is
 * expected and caller.QueryEOQFlag() is false.
 */
using AWEClientLibrary.Client;
using AWEClientLibrary.WorldModel;
using GeoFramework;
using ZalleRex;

namespace GPSMission
{
    public class AutomatedInteraction
    {
        private InventoryModel lastInvModel;
        /// <summary>
        /// Raised by pickups and lowered by counted rises; it is clamped so it never goes below
        /// zero.
        /// </summary>
        private int expectedGold;
        private IAWEServiceProvider serviceProvider;

        public AutomatedInteraction(IAWEServiceProvider serviceProvider)
        {
            this.serviceProvider = serviceProvider;
        }

        public int AutoReceive(InventoryModel currentInvModel, GPSMission caller)
        {
            int received = 0;
            // The check is by reference, so a repeated instance counts nothing. A null snapshot is
            // still stored below, so the next snapshot only seeds the baseline.
            if (currentInvModel != null && currentInvModel != lastInvModel)
            {
                if (null == lastInvModel)
                {
                    // The first snapshot only seeds the baseline; nothing is counted as received,
                    // and gold already owned is not expected from pickups.
                }
                else
                {
                    if (!caller.QueryEOQFlag() && expectedGold > 0)
                    {
                        int diff = currentInvModel.GoldCount - lastInvModel.GoldCount;

                        if (diff > 0)
                        {
                            // Example: with 30 expected, gold going from 100 to 150 reports 50
                            // received and expects -20, which is clamped to 0.
                            expectedGold -= diff;
                            if (expectedGold < 0)
                            {
                                expectedGold = 0;
                            }

                            received = diff;
                        }
                    }
                }
            }

            lastInvModel = currentInvModel;

            return received;
        }


        public void AutoPickupGold(Item goldHeap)
        {
            WorldServer worldServer = serviceProvider.GetCommandQueueClientWorldServer();
            TemporaryPosition pos = worldServer.GetCurrentPlayerPosition();

            if (goldHeap.GetDistanceTo(pos).IsLessThan(new Distance(40.0, DistanceUnit.Meters)))
            {
                worldServer.Pickup(goldHeap, pos);
                // Only a heap in range is picked up, so only its gold is expected.
                expectedGold += goldHeap.Count;
            }
        }
    }
}
