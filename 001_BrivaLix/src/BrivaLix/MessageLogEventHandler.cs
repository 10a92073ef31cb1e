/*
 * Delegate for handlers that receive a batch of log messages as one array.
 */
namespace BrivaLix
{
    public delegate void MessageLogEventHandler(LogMessage[] messages);   
}
