namespace SeldeTor {
    //Interface created for Sleep Delegate
    public interface SleepManager {
        /// <summary>
        /// Called to put the part into its sleep state; WakeUp reverses it.
        /// </summary>
        void GoToSleep();

        void WakeUp();
    }
}
