// Stand-in for FastLogAsync: a log that appends timestamped lines to a daily file in LogFileDir.
using System;
using System.IO;

namespace FastLogAsync
{
    public static class Log
    {
        static readonly object gate = new object();

        public static string LogFileDir { get; set; }

        public static void Info(string message) => Write("INFO", message);

        public static void InfoDebug(string message) => Write("DEBUG", message);

        static void Write(string level, string message)
        {
            if (string.IsNullOrEmpty(LogFileDir)) return;
            lock (gate)
            {
                Directory.CreateDirectory(LogFileDir);
                File.AppendAllText(Path.Combine(LogFileDir, DateTime.Now.ToString("yyyyMMdd") + ".log"),
                    DateTime.Now.ToString("HH:mm:ss.fff") + " " + level + " " + message + Environment.NewLine);
            }
        }
    }
}
