using System;
using System.Collections.Generic;
using System.Linq;

namespace Common;

/// <summary>
/// Represents a simple timer tracking class.
/// </summary>
public static class TimerManager
{
    /// <summary>
    /// The function that can print our debug output.
    /// </summary>
    public static WriteLineDelegate WriteLine;

    /// <summary>
    /// A description for the overall timer.
    /// </summary>
    public static string Description { get; set; }

    /// <summary>
    /// Flags whether the timer has been started or not.
    /// </summary>
    private static bool Started { get; set; } = false;
    /// <summary>
    /// The known, sub timers and their information.
    /// </summary>
    private static Dictionary<string, TimeRecord> Timers { get; } = [];
    /// <summary>
    /// The time that the parent timer started.
    /// </summary>
    private static DateTime StartTime { get; set; }
    /// <summary>
    /// The time that the parent timer stopped.
    /// </summary>
    private static DateTime StopTime { get; set; }

    /// <summary>
    /// The total elapsed time overall.
    /// </summary>
    public static TimeSpan TotalElapsedTime => StopTime - StartTime;

    /// <summary>
    /// Creates a sub timer.
    /// </summary>
    /// <param name="name">The name of the sub timer.</param>
    /// <returns>A NamedTimer for this timer.</returns>
    public static NamedTimer CreateTimer(string name)
    {
        // An existing name keeps its totals, so several timers with the same name add up under one
        // record.
        if (!Timers.ContainsKey(name))
        {
            var timeRecord = new TimeRecord()
            {
                Name = name,
                Elapsed = TimeSpan.Zero,
                Count = 0
            };
            Timers.Add(name, timeRecord);
        }
        var timer = new NamedTimer(name);
        // Static subscription: the manager holds no reference to the timer, and every timer
        // reports through this handler.
        timer.LogElapsedTime += LogElapsedTime;

        return timer;
    }

    /// <summary>
    /// Logs the elapsed time for the named timer.
    /// </summary>
    /// <param name="name">The name of the timer.</param>
    /// <param name="elapsed">The elapsed time on the timer.</param>
    private static void LogElapsedTime(string name, TimeSpan elapsed)
    {
        // Time logged before StartTiming or after StopTiming is dropped, though the record still
        // shows in the report.
        if (!Started)
            return;

        // Records removed by Reset are not recreated, so a timer created before Reset stops
        // counting.
        if (Timers.ContainsKey(name))
        {
            Timers[name].Elapsed = Timers[name].Elapsed.Add(elapsed);
            Timers[name].Count++;
        }
    }

    /// <summary>
    /// Generates a timing report.
    /// </summary>
    public static void Report()
    {
        // With no output assigned the report is skipped entirely.
        if (WriteLine is not WriteLineDelegate)
            return;

        WriteLine("");
        WriteLine($"Timing Report for: {Description}");
        WriteLine("");
        WriteLine(
            $"Count Elapsed            Average            Name ");
        WriteLine(
            $"---------------------------------------------------------------------------------------------------------");
        foreach (var pair in Timers.OrderByDescending(i => i.Value.Elapsed))
        {
            var name = pair.Key;
            var count = pair.Value.Count.ToString();
            // Counts of up to five digits are right-aligned under the Count header; longer counts
            // push the row out of line.
            if (count.Length < 5)
                count = count.PadLeft(5);

            // A zero count leaves Elapsed as the average; since logging raises both together, that
            // is zero then.
            var average = pair.Value.Count == 0
                ? pair.Value.Elapsed
                : TimeSpan.FromTicks(pair.Value.Elapsed.Ticks / pair.Value.Count);

            WriteLine(
                $"{count} {pair.Value.Elapsed.ToString("G")} {average.ToString("G")} {name}");
        }

        // Total is StopTime minus StartTime, so it is only meaningful after StartTiming and
        // StopTiming have both run.
        if (Timers.Count > 0)
        {
            WriteLine($"      ------------------");
            WriteLine($"      {TotalElapsedTime.ToString("G")} Total");
        }
        WriteLine("");
    }

    /// <summary>
    /// Does a reset of the timer.
    /// </summary>
    public static void Reset()
    {
        // Clears only the sub timers; Started and the start and stop times are kept.
        Timers.Clear();
    }

    /// <summary>
    /// Starts the parent timer.
    /// </summary>
    public static void StartTiming()
    {
        StartTime = DateTime.Now;
        Started = true;
    }

    /// <summary>
    /// Stops the parent timer.
    /// </summary>
    public static void StopTiming()
    {
        Started = false;
        StopTime = DateTime.Now;
    }
}
