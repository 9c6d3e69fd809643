/*
 * Appends timestamped lines to one log file under a single lock, and archives that file once it
 * reaches a size limit. Archives older than the retention period are deleted. Each write runs a
 * cleanup pass at most once an hour, then a size check and rotation, then the append, in that
 * order. A failure in any of these steps is caught and discarded. LogEx flattens an exception
 * chain into one text block and sends it through the same write path.
 */
using System;
using System.IO;
using System.Text;

namespace Renvoto.Logging;

/// <summary>
/// Simple and safe file logger with size-based rotation + retention cleanup.
/// Logging failures never crash the host.
/// </summary>
public sealed class FileLogger : ILogger
{
    private readonly FileLoggerOptions _options;
    private readonly object _sync = new();
    /// <summary>
    /// Starts at MinValue so the first write always runs a cleanup pass.
    /// </summary>
    private DateTime _lastCleanupUtc = DateTime.MinValue;

    public FileLogger(FileLoggerOptions options)
    {
        _options = options ?? throw new ArgumentNullException(nameof(options));
        if (string.IsNullOrWhiteSpace(_options.FolderPath))
            throw new ArgumentException("FolderPath is required.", nameof(options));
        if (string.IsNullOrWhiteSpace(_options.FileName))
            throw new ArgumentException("FileName is required.", nameof(options));

        Directory.CreateDirectory(_options.FolderPath);
    }

    /// <summary>
    /// Local time is formatted with the configured pattern and followed by ": ", so every entry
    /// begins "timestamp: ".
    /// </summary>
    private string TimeStamp => _options.NowLocal().ToString(_options.TimestampFormat) + ": ";

    private string GetLogFilePath() => Path.Combine(_options.FolderPath, _options.FileName);

    private string GetLogBaseName() => Path.GetFileNameWithoutExtension(_options.FileName);

    /// <summary>
    /// For FileName "App.Log" and a given timestamp, this gives "App.&lt;timestamp&gt;.Log", which
    /// the cleanup search pattern matches.
    /// </summary>
    private string GetArchiveFileName(string timestamp) => GetLogBaseName() + "." + timestamp + ".Log";

    private string GetArchiveSearchPattern() => GetLogBaseName() + ".*.Log";

    /// <summary>Write a log line. Never throws.</summary>
    public void WriteLine(string message)
    {
        // Null, empty or whitespace-only messages are dropped without touching the file.
        if (string.IsNullOrWhiteSpace(message)) return;

        try
        {
            lock (_sync)
            {
                // Cleanup runs before rotation, so a file archived by this call is not checked
                // until a later pass.
                CleanupIfNeeded();
                RotateIfNeeded();

                File.AppendAllText(GetLogFilePath(), TimeStamp + message + Environment.NewLine);
            }
        }
        catch
        {
            // Intentionally swallow all logging errors.
        }
    }

    /// <summary>Alias for WriteLine.</summary>
    public void Log(string message) => WriteLine(message);

    /// <summary>Write exception details.</summary>
    public void LogEx(Exception ex)
    {
        // Unlike WriteLine, a null exception throws here, outside the swallowing try block.
        if (ex is null) throw new ArgumentNullException(nameof(ex));

        var sb = new StringBuilder();
        var level = 0;

        sb.AppendLine($"{TimeStamp} [EXCEPTION]");

        Exception? current = ex;
        while (current is not null)
        {
            // Level 0 is the outer exception and each inner exception gets a number. A chain of
            // two inner exceptions yields "Base Exception", "# 1" and "# 2".
            sb.AppendLine((level > 0 ? $"\nInner Exception # {level} | " : "\nBase Exception: ") + current.Message + "\n");

            if (!string.IsNullOrEmpty(current.StackTrace))
                sb.AppendLine("Stack Trace: " + current.StackTrace + "\n");

            current = current.InnerException;
            level++;
        }

        // The whole block becomes a single entry with one timestamp prefix, and the header line
        // adds a second timestamp.
        WriteLine(sb.ToString());
    }

    /// <summary>Forces a cleanup pass immediately (best-effort).</summary>
    public void CleanupNow()
    {
        try
        {
            lock (_sync)
            {
                CleanupIfNeeded(force: true);
            }
        }
        catch
        {
            // swallow
        }
    }

    private void RotateIfNeeded()
    {
        var logFilePath = GetLogFilePath();
        var fi = new FileInfo(logFilePath);
        if (!fi.Exists) return;

        // The size is checked before appending, so the file can exceed the limit by one entry.
        // With the default limit, a file of exactly 5,242,880 bytes rotates before the next write.
        if (fi.Length < _options.MaxLogBytes) return;

        // Rotate: RenvotoService.Log -> RenvotoService.20260129_182012.Log
        var timestamp = _options.NowLocal().ToString("yyyyMMdd_HHmmss");
        var archiveName = GetArchiveFileName(timestamp);
        var archivePath = Path.Combine(_options.FolderPath, archiveName);

        // If the archive already exists (fast successive rotations), replace it.
        if (File.Exists(archivePath))
        {
            // Archive names resolve only to the second, so two rotations in the same second
            // overwrite the earlier archive.
            File.Delete(archivePath);
        }

        // After the move, the next append creates a new empty log file.
        File.Move(logFilePath, archivePath);
    }

    private void CleanupIfNeeded(bool force = false)
    {
        var now = _options.NowUtc();
        // Outside a forced pass, cleanup is skipped if less than one hour has passed since the
        // last recorded pass.
        if (!force && (now - _lastCleanupUtc) < TimeSpan.FromHours(1)) return;

        // The time is recorded before the work starts, so a pass that fails still waits a full
        // hour before retrying.
        _lastCleanupUtc = now;

        try
        {
            // With RetentionDays 30, any archive last written more than 30 local days ago is
            // removed.
            var cutoff = _options.NowLocal().AddDays(-_options.RetentionDays);
            var searchPattern = GetArchiveSearchPattern();

            var files = Directory.EnumerateFiles(_options.FolderPath, searchPattern, SearchOption.TopDirectoryOnly);

            foreach (var file in files)
            {
                try
                {
                    var fi = new FileInfo(file);
                    // LastWriteTime for archived logs is a good proxy for when they were last touched.
                    if (fi.LastWriteTime < cutoff)
                    {
                        fi.Delete();
                    }
                }
                catch
                {
                    // ignore per-file issues
                }
            }
        }
        catch
        {
            // ignore
        }
    }
}
