/*
 * Declares delegate signatures for reporting a named elapsed time and writing a message line.
 */
using System;
using System.Runtime.CompilerServices;

#pragma warning disable CA1416

namespace Common
{
    public delegate void LogElapsedTimeDelegate(string name, TimeSpan elapsed);
    public delegate void WriteLineDelegate(String message);
}
