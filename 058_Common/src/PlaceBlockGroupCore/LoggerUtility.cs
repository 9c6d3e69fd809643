/*
 * Holds one process-wide file logger that Initialize builds and the write methods read, with a
 * lock around every read and swap of the shared reference. Until Initialize succeeds, or after it
 * fails, the logger is null, so WriteLine, Log and LogEx return without writing and early log
 * calls are dropped.
 */
using System;
using Renvoto.Logging;

namespace PlaceBlockGroupCore
{
    class LoggerUtility
    {
        private static readonly object Sync = new object();
        private static ILogger _logger;

        public static void Initialize(string folderPath, string fileName)
        {
            if (folderPath == null) throw new ArgumentNullException(nameof(folderPath));
            if (fileName == null) throw new ArgumentNullException(nameof(fileName));

            // Any exception while building the logger or running its cleanup is swallowed, and
            // logging stays off instead of the error reaching the caller.
            try
            {
                lock (Sync)
                {
                    // Each log file is capped at 5 MB (5 * 1024 * 1024 bytes) and kept for 30
                    // days, and cleanup runs right after construction.
                    _logger = new FileLogger(new FileLoggerOptions
                    {
                        FolderPath = folderPath,
                        FileName = TrimLeadingDirectorySeparators(fileName),
                        MaxLogBytes = 5 * 1024 * 1024L,
                        RetentionDays = 30
                    });
                    (_logger as FileLogger)?.CleanupNow();
                }
            }
            catch
            {
                lock (Sync) { _logger = null; }
            }
        }

        public static void WriteLine(string s)
        {
            ILogger logger;
            // The reference is copied under the lock and used outside it. Exceptions from
            // WriteLine are not caught here, while LogEx does catch them.
            lock (Sync) { logger = _logger; }
            if (logger == null) return;
            logger.WriteLine(s);
        }

        public static void Log(string s) => WriteLine(s);

        public static void LogEx(Exception ex)
        {
            ILogger logger;
            lock (Sync) { logger = _logger; }
            if (logger == null) return;
            try { logger.LogEx(ex); } catch { }
        }

        internal static void ConfigureForTests(string folder)
        {
            if (folder == null) throw new ArgumentNullException(nameof(folder));
            // Rejects empty or whitespace folders, which Initialize itself would accept.
            if (string.IsNullOrWhiteSpace(folder)) throw new ArgumentException("Folder is required.", nameof(folder));
            Initialize(folder, "Tests.Log"); 
        }

        private static string TrimLeadingDirectorySeparators(string fileName)
        {
            // For example, "/app.log" becomes "app.log". A name made only of separators, or only
            // of whitespace, falls back to "Application.Log".
            var trimmed = fileName.TrimStart(new[] { '\\', '/' });
            return string.IsNullOrWhiteSpace(trimmed) ? "Application.Log" : trimmed;
        }
    }
}
