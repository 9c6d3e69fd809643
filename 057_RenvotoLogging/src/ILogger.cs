using System;

namespace Renvoto.Logging;

/// <summary>
/// Small, safe logging abstraction.
/// </summary>
public interface ILogger
{
    /// <summary>
    /// Blank or whitespace messages are dropped.
    /// </summary>
    void WriteLine(string message);
    void Log(string message);
    void LogEx(Exception ex);
}
