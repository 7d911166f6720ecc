namespace CModule
{
    /// <summary>
    /// The application's single heartbeat object, shared by every part of the process.
    /// </summary>
    public class HeartBeat
    {
        private static readonly HeartBeat instance = new HeartBeat();

        private HeartBeat()
        {
        }

        public static HeartBeat GetInstance => instance;
    }
}
