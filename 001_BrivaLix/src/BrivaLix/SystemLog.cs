/*
 * A static logger that sends each message to every registered IMessageLogWriter, keyed by writer
 * ID. Each level method compares messageLogLevel with the message type's value, then, under a lock
 * on the writers dictionary, passes the type, a timestamp and the text to each writer. A writer
 * that throws is skipped while the others still receive the message, and none of the public
 * methods lets an exception escape. Timestamps come from GetDate, which is UTC while useUTCTime is
 * set. LogMessage and LogMessageType describe a single entry.
 */
using System;
using System.Collections.Generic;

namespace BrivaLix
{
    /// <summary>
    /// Holds one entry; the constructor that takes only a message stamps it Verbose with local
    /// time, whereas SystemLog itself stamps UTC by default.
    /// </summary>
    public class LogMessage
    {
        public readonly LogMessageType MessageType;
        public readonly DateTime Time;
        public string Message;
        public LogMessage(string message) : this(LogMessageType.Verbose, DateTime.Now, message) { }
        /// <summary>
        /// These default to empty strings rather than null.
        /// </summary>
        public string ThreadName = "";
        public string ComponentName = "";
        public string ClassID = "";
        public LogMessage(LogMessageType type, DateTime time, string message)
        {
            this.MessageType = type;
            this.Time = time;
            this.Message = message;
        }
    }

    /// <summary>
    /// The values run from Verbose = 1 to Others = 6. A message is written when messageLogLevel is
    /// at least its value, so a level of 3 writes Verbose, Info and Warning but drops Error and
    /// Exception.
    /// </summary>
    public enum LogMessageType
    {
        Verbose = 1, Info, Warning, Error, Exception, Others
    };

    public class SystemLog
    {
        /// <summary>
        /// At 65535, every message type passes the level check.
        /// </summary>
        private static int messageLogLevel = 65535;
        /// <summary>
        /// GetDate returns DateTime.UtcNow while this is true.
        /// </summary>
        static bool useUTCTime = true;

        // Close all the writers
        public static void Close()
        {
            try
            {
                // Each writer is closed under the lock, and a failure in one is ignored. All
                // writers are then removed, so later messages reach nothing until a writer is
                // registered again.
                lock (writers)
                {
                    foreach (IMessageLogWriter writer in writers.Values)
                    {
                        try { writer.Close(); }
                        catch { }
                    }
                    writers.Clear();
                }
            }
            catch
            {
            }
        }

        private static DateTime GetDate()
        {
            if (useUTCTime)
                return DateTime.UtcNow;
            return DateTime.Now;
        }


        // Writing a message of type Verbose to the message log
        public static void Verbose(string message)
        {
            try
            {
                if (messageLogLevel >= (int)LogMessageType.Verbose)
                {
                    lock (writers)
                    {
                        foreach (IMessageLogWriter writer in writers.Values)
                        {
                            // GetDate is called once per writer, so two writers can receive
                            // slightly different times for the same message.
                            try { writer.WriteMessage(LogMessageType.Verbose, GetDate(), message); }
                            catch { }
                        }
                    }
                }
            }
            catch
            {
            }
        }

        // Writing a message of type Info to the message log
        public static void Info(string message)
        {
            try
            {
                if (messageLogLevel >= (int)LogMessageType.Info)
                {
                    lock (writers)
                    {
                        foreach (IMessageLogWriter writer in writers.Values)
                        {
                            try { writer.WriteMessage(LogMessageType.Info, GetDate(), message); }
                            catch { }
                        }
                    }
                }
            }
            catch
            {
            }
        }


        // Writing a message of type Warning to the message log
        public static void Warning(string message)
        {
            try
            {
                if (messageLogLevel >= (int)LogMessageType.Warning)
                {
                    lock (writers)
                    {
                        foreach (IMessageLogWriter writer in writers.Values)
                        {
                            try { writer.WriteMessage(LogMessageType.Warning, GetDate(), message); }
                            catch { }
                        }
                    }
                }
            }
            catch
            {
            }
        }

        // Writing a message of type Error to the message log
        public static void Error(string message)
        {
            try
            {
                if (messageLogLevel >= (int)LogMessageType.Error)
                {
                    lock (writers)
                    {
                        foreach (IMessageLogWriter writer in writers.Values)
                        {
                            try { writer.WriteMessage(LogMessageType.Error, GetDate(), message); }
                            catch { }
                        }
                    }
                }
            }
            catch
            {
            }
        }


        // Writing a message of type Exception to the message log
        public static void Exception(Exception ex)
        {
            try
            {
                if (messageLogLevel >= (int)LogMessageType.Exception)
                {
                    lock (writers)
                    {
                        foreach (IMessageLogWriter writer in writers.Values)
                        {
                            // ToString includes the exception type, its message and its stack
                            // trace; a null ex throws here, that throw is caught, and nothing is
                            // written.
                            try { writer.WriteMessage(LogMessageType.Exception, GetDate(), ex.ToString()); }
                            catch { }
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Keyed by writer ID; every access in this class locks on this dictionary.
        /// </summary>
        static Dictionary<string, IMessageLogWriter> writers = new Dictionary<string, IMessageLogWriter>();
        public static void RegisterWriter(IMessageLogWriter writer)
        {
            try
            {
                lock (writers)
                {
                    // A null writer, an empty ID or an ID that is already registered is ignored,
                    // so the first writer registered under an ID stays.
                    if (writer != null && !string.IsNullOrEmpty(writer.ID) && !writers.ContainsKey(writer.ID))
                    {
                        try { writers.Add(writer.ID, writer); }
                        catch { }
                    }
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Removes by ID, so whatever writer is registered under that ID goes, even when it is a
        /// different instance.
        /// </summary>
        public static void UnregisterWriter(IMessageLogWriter writer)
        {
            try
            {
                if (writer != null)
                {
                    UnregisterWriter(writer.ID);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// A null, empty or unknown ID is ignored.
        /// </summary>
        public static void UnregisterWriter(string writerID)
        {
            try
            {
                lock (writers)
                {
                    if (!string.IsNullOrEmpty(writerID) && writers.ContainsKey(writerID))
                    {
                        writers.Remove(writerID);
                    }
                }
            }
            catch
            {
            }
        }
    }

}
