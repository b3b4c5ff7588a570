using Generic.Log.Server;

namespace Generic.Log.Client
{
    public class LogClient
    {
        /// <summary>
        /// Save an event trace through the log server
        /// </summary>
        public static void SaveEventInRemoteLogFile(string sEventDescription)
        {
            LogServer.SaveEventInLogFile(sEventDescription);
        }
    }
}
