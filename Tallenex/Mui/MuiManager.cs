using System;
using System.IO;

namespace Tallenex.Mui
{
    public static class MuiManager
    {
        // The log file: Tallenex.log in the user's temp folder.
        private static readonly string logFilePath = Path.Combine(Path.GetTempPath(), "Tallenex.log");

        /// <summary>Appends a time-stamped line to the log file; a log that can't be written is skipped.</summary>
        public static void WriteLogMessage(string message)
        {
            try
            {
                File.AppendAllText(logFilePath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "  " + message + Environment.NewLine);
            }
            catch (IOException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
        }
    }
}
