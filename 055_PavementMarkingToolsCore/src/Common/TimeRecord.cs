/*
 * Pairs a name with an elapsed time span and a count.
 */
using System;

namespace Common
{
    public class TimeRecord
    {
        public string Name { get; set; }
        public TimeSpan Elapsed { get; set; }
        public int Count { get; set; }
    }
}
