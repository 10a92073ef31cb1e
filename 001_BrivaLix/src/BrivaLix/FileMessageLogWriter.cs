using System;
using System.IO;

namespace BrivaLix
{
    /// <summary>
    /// Appends each log message as one line to BrivaLix.log in the given folder. The folder may be
    /// given as a file: URI, as the directory of the assembly's CodeBase.
    /// </summary>
    public class FileMessageLogWriter : IMessageLogWriter
    {
        public const string FileName = "BrivaLix.log";

        StreamWriter writer;

        public FileMessageLogWriter(string folder)
        {
            if (folder.StartsWith("file:", StringComparison.OrdinalIgnoreCase))
            {
                // GetDirectoryName leaves "file:/folder" of "file:///folder/program.exe".
                folder = folder.Substring("file:".Length);
                while (folder.StartsWith("//"))
                    folder = folder.Substring(1);
            }
            writer = new StreamWriter(Path.Combine(folder, FileName), true);
            writer.AutoFlush = true;
        }

        public string ID
        {
            get { return "FileMessageLogWriter"; }
        }

        public void WriteMessage(LogMessageType type, DateTime time, string message)
        {
            lock (this)
            {
                if (writer != null)
                    writer.WriteLine(time.ToString("yyyy-MM-dd HH:mm:ss") + " " + type + " " + message);
            }
        }

        public void Close()
        {
            lock (this)
            {
                if (writer != null)
                {
                    writer.Close();
                    writer = null;
                }
            }
        }
    }
}
