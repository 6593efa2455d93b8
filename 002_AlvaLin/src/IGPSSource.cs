/*
 * Contract for position sources that GPSHelper starts, stops, checks and registers with.
 */
namespace AlvaLin
{
    internal interface IGPSSource
    {
        void Start();
        void Stop();
        void Dispose();

        void DoSanityCheck();

        void Register(GPSHelper listener);
    }
}
