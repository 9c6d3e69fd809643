/*
 * Delegate shapes for passing message and elapsed-time logging callbacks.
 */
namespace Common;

public delegate void WriteLineDelegate(string message);
public delegate void LogElapsedTimeDelegate(string name, TimeSpan elapsed);
