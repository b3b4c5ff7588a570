using System;

namespace Generic.Log
{
    /// <summary>
    /// Thrown once an error has been saved in the log file, so the callers above
    /// pass it on without saving it again.
    /// </summary>
    [Serializable]
    public class LogSavedException : Exception
    {
    }
}
