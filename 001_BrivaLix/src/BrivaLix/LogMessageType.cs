using System;

namespace BrivaLix
{
    public enum LogMessageType
    {
        /// <summary>
        /// Values rise with severity from 1 to 5; no member is 0, so the default value matches
        /// none.
        /// </summary>
        Verbose = 1,
        Info = 2,
        Warning = 3,
        Error = 4,
        Exception = 5,
    }
}
