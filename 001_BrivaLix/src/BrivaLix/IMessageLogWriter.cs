/*
 * Contract for a log sink, identified by ID, that writes typed, timestamped messages and can be
 * closed.
 */
using System;

namespace BrivaLix
{
    public interface IMessageLogWriter
    {
        string ID { get; }  
        void WriteMessage(LogMessageType type, DateTime time, string message);
        void Close();
    }
}
