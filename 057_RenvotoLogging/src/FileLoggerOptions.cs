using System;

namespace Renvoto.Logging;

/// <summary>
/// Configuration options for <see cref="FileLogger"/>.
/// </summary>
public sealed class FileLoggerOptions
{
    /// <summary>Folder where the log files are written.</summary>
    public required string FolderPath { get; init; }

    /// <summary>
    /// Log file name including the base (for example: "RenvotoService.Log").
    /// Rotated logs are written as "RenvotoService.YYYYMMDD_HHmmss.Log".
    /// </summary>
    public required string FileName { get; init; }

    /// <summary>Maximum size (bytes) before rotating the current log file.</summary>
    public long MaxLogBytes { get; init; } = 5 * 1024 * 1024;

    /// <summary>Number of days to keep rotated logs.</summary>
    public int RetentionDays { get; init; } = 30;

    /// <summary>Timestamp format used in log lines.</summary>
    public string TimestampFormat { get; init; } = "yyyy-MM-dd HH:mm:ss.fff";

    /// <summary>Time provider (kept as function to make testing trivial).</summary>
    public Func<DateTime> NowLocal { get; init; } = () => DateTime.Now;

    /// <summary>UTC time provider (used for rate-limiting cleanup).</summary>
    public Func<DateTime> NowUtc { get; init; } = () => DateTime.UtcNow;
}
