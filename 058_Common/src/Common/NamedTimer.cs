/*
 * Extends Stopwatch so that it starts on construction and, on Dispose, stops and reports its name
 * and elapsed time through LogElapsedTime. This lets a using block time its body.
 */
using System;
using System.Diagnostics;

namespace Common
{
    public class NamedTimer : Stopwatch, IDisposable
    {
        /// <summary>
        /// If left null, disposal still stops the timer but nothing is reported.
        /// </summary>
        public LogElapsedTimeDelegate LogElapsedTime;

        public NamedTimer(string name)
        {
            Name = name;
            Start();
        }

        private string Name { get; set; }

        #region IDisposable Support

        private bool disposedValue = false;

        protected virtual void Dispose(bool disposing)
        {
            // The flag makes repeated Dispose calls report the elapsed time only once.
            if (!disposedValue)
            {
                if (disposing)
                {
                    Stop();
                    LogElapsedTime?.Invoke(Name, Elapsed);
                }

                disposedValue = true;
            }
        }

        ~NamedTimer()
        {
        }

        public void Dispose()
        {
            Dispose(true);
        }

        #endregion IDisposable Support
    }
}
