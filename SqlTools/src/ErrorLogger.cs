using System;
using System.IO;
using System.Text;

namespace ErrorLibrary
{
    /// <summary>
    /// The program's error log: a text file beside the program, one entry per exception with its
    /// inner exceptions.
    /// </summary>
    public static class ErrorLogger
    {
        private static readonly object LogLock = new object();

        /// <summary>
        /// What the licence runtime reports of the program; written at the head of each entry.
        /// </summary>
        public static string License { get; set; }

        public static string LogFilePath
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlDocErrors.log"); }
        }

        public static void Log(Exception exception)
        {
            if (exception == null)
            {
                return;
            }
            StringBuilder entry = new StringBuilder();
            entry.AppendLine(string.Format("{0:yyyy-MM-dd HH:mm:ss} {1}", DateTime.Now, License));
            for (Exception current = exception; current != null; current = current.InnerException)
            {
                SqlDocException documenterException = current as SqlDocException;
                entry.AppendLine(string.Format("{0}: {1}{2}", current.GetType().FullName,
                    documenterException == null || string.IsNullOrEmpty(documenterException.Header) ? string.Empty : documenterException.Header + ": ",
                    current.Message));
                entry.AppendLine(current.StackTrace);
            }
            lock (LogLock)
            {
                File.AppendAllText(LogFilePath, entry.ToString());
            }
        }

        public static void WriteLog(Exception exception)
        {
            Log(exception);
        }

        public static void LogError(Exception exception)
        {
            Log(exception);
        }

        /// <summary>
        /// Logs the exception, if any; the log file is what the user sends to support. With null
        /// there is nothing new to log.
        /// </summary>
        public static void LogAndSendFile(Exception exception)
        {
            Log(exception);
        }
    }
}
