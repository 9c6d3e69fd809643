using System;
using System.Collections.Generic;
using System.Linq;

namespace Common
{
    /// <summary>
    /// Provides common elapsed time logging functionality when a using block exits scope
    /// </summary>
    public class NamedTimer : IDisposable
    {
        private bool isDisposed;

        /// <summary>
        /// DateTime.Now is wall-clock time, so clock changes during a timed block change the
        /// measured span.
        /// </summary>
        private DateTime startTime;
        private DateTime stopTime;

        public string Name { get; set; }

        public event LogElapsedTimeDelegate LogElapsedTime;

        public NamedTimer(string name)
        {
            Name = name;
            startTime = DateTime.Now;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Repeat disposal does nothing, so a timer is reported at most once.
            if (!isDisposed)
            {
                if (disposing)
                {
                    stopTime = DateTime.Now;
                    if(LogElapsedTime != null)
                    {
                        //Write the elapsed time time back to the class that created us
                        LogElapsedTime(Name, stopTime - startTime);
                    }
                }
                isDisposed = true;
            }
        }
    }

    /// <summary>
    /// Used to collect and report on times
    /// </summary>
    public class TimeRecord
    {
        public string Name { get; set; }
        public TimeSpan Elapsed { get; set; }
        public int Count { get; set; }
    }

    /// <summary>
    /// A delegate for the timer manager. Tho pass values to NamedTimer which handles the using block syntax.
    /// </summary>
    public delegate void LogElapsedTimeDelegate(string name, TimeSpan elapsed);
    public delegate void WriteLineDelegate(string message);

    /// <summary>
    /// Keeps track of total time spent in this command as well as all time spent in named using blocks
    /// </summary>
    public static class TimerManager
    {
        public static WriteLineDelegate WriteLine;  
        public static string Description { get; set; } 

        private static bool Started { get; set; } = false;

        //A dictionary to keep track of all the time spent in named timers Started with CreateTimer().
        private static Dictionary<string, TimeRecord> Timers { get; } = new Dictionary<string, TimeRecord>();

        private static DateTime StartTime { get; set; }
        private static DateTime StopTime { get; set; }

        public static TimeSpan TotalElapsedTime { get { return StopTime - StartTime; } }

        /// <summary>
        /// Creates a named time to be used inside a using block.
        /// </summary>
        public static NamedTimer CreateTimer(string name)
        {
            NamedTimer timer = null;

            if (!Timers.ContainsKey(name))
            {
                // One record is kept per name, so repeated timers with the same name add to the
                // same total and count.
                var elapsed = new TimeRecord() { Name = name, Elapsed = new TimeSpan(), Count = 0 };
                Timers.Add(name, elapsed);
            }

            timer = new NamedTimer(name);
            // Each timer reports to the manager when it is disposed; this is the only subscriber
            // added here.
            timer.LogElapsedTime += LogElapsedTime;
            return timer;
        }

        /// <summary>
        /// This is called at the end of the using block.
        /// </summary>
        private static void LogElapsedTime(string name, TimeSpan elapsed)
        {
            // Spans are dropped unless StartTiming has run and StopTiming has not, even though a
            // record was created.
            if (!Started) return;

            if (Timers.ContainsKey(name))
            {
                Timers[name].Elapsed = Timers[name].Elapsed + elapsed;
                Timers[name].Count++;
            }
        }

        /// <summary>
        /// Displays all the named timers and the command's total execution time.
        /// Writes to the command prompt.
        /// </summary>
        public static void Report()
        {
            if (WriteLine == null) return;

            WriteLine("");
            WriteLine(string.Format("Timing Report for: {0}", Description));
            WriteLine("");

            WriteLine(string.Format("{0}", "Count Elapsed            Average            Name "));
            WriteLine(string.Format("{0}", "---------------------------------------------------------------------------------------------------------"));

            // Slowest entries are listed first.
            var sorted = Timers.OrderByDescending(i => i.Value.Elapsed);

            foreach (KeyValuePair<string, TimeRecord> pair in sorted)
            {
                string name = pair.Key;
                string count = pair.Value.Count.ToString();
                if (count.Length < 5) count = count.PadLeft(5);
                // Timers never reported show a count of 0 and their elapsed time as the average.
                // For example, 3 runs taking 900 ms in all average 300 ms.
                TimeSpan average = pair.Value.Count == 0 ? pair.Value.Elapsed : TimeSpan.FromTicks(pair.Value.Elapsed.Ticks / pair.Value.Count);
                WriteLine(string.Format("{0} {1} {2} {3}", count, pair.Value.Elapsed.ToString("G"), average.ToString("G"), name));
            }

            if (Timers.Count > 0)
            {
                WriteLine(string.Format("{0}", "      ------------------"));
                // The total is StopTime minus StartTime, so it is only meaningful after
                // StopTiming.
                WriteLine(string.Format("      {0} Total", TotalElapsedTime.ToString("G")));
            }
            WriteLine("");
        }

        /// <summary>
        /// Turns on tracking and sets the total elapsed time.
        /// </summary>
        public static void StartTiming()
        {
            StartTime = DateTime.Now;
            Started = true;
        }

        /// <summary>
        /// Turns off tracking and sets the total end time.
        /// </summary>
        public static void StopTiming()
        {
            Started = false;
            StopTime = DateTime.Now;
        }

        /// <summary>
        /// Resets the timers.
        /// </summary>
        public static void Reset()
        {
            // Only the named records are cleared; the start and stop times and the started flag
            // stay as they are.
            Timers.Clear();
        }


    } // end class

}
