/*
 * Appends one UTF-8 line per message to a fixed file, prefixed by the local time as year-month-day
 * and 24-hour time.
 */
using System;
using System.IO;
using System.Text;

namespace WELROFEN.Access2Sql.Tools
{
    /// <summary>
    /// Appends dated messages to a text file.
    /// </summary>
    public class Logger
    {
        public Logger(string logFilePath)
        {
            LogFilePath = logFilePath;
        }

        public string LogFilePath { get; }

        public void LogMessageToFile(string message)
        {
            // AppendAllText creates the file if it is missing and opens and closes it on each
            // call.
            File.AppendAllText(LogFilePath, string.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", DateTime.Now, message, Environment.NewLine), Encoding.UTF8);
        }
    }
}
