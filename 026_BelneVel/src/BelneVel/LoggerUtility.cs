using System;
using Renvoto.Logging;

namespace BelneVel
{
    /// <summary>
    /// The plug-in's log file, written through Renvoto.Logging; calls before Initialize do nothing.
    /// </summary>
    internal static class LoggerUtility
    {
        private static readonly object Sync = new object();
        private static ILogger _logger;

        public static void Initialize(string folderPath, string fileName)
        {
            try
            {
                lock (Sync)
                {
                    _logger = new FileLogger(new FileLoggerOptions
                    {
                        FolderPath = folderPath,
                        FileName = fileName.TrimStart('\\', '/'),
                        MaxLogBytes = 5 * 1024 * 1024L,
                        RetentionDays = 30
                    });
                }
            }
            catch
            {
                lock (Sync) { _logger = null; }
            }
        }

        public static void Log(string s)
        {
            ILogger logger;
            lock (Sync) { logger = _logger; }
            logger?.WriteLine(s);
        }

        public static void LogEx(Exception ex)
        {
            ILogger logger;
            lock (Sync) { logger = _logger; }
            try { logger?.LogEx(ex); } catch { }
        }
    }
}
