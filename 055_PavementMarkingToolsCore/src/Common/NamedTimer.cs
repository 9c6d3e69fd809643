using System;
using System.Diagnostics;

namespace Common
{
    /// <summary>
    /// A Stopwatch that starts on creation and reports its elapsed time once, when it is disposed,
    /// for use in a using block.
    /// </summary>
    public class NamedTimer : Stopwatch, IDisposable
    {
        private string Name { get; set; }

        // Delegate for optional timer logging
        public delegate void LogElapsedTimeDelegate(string Name, TimeSpan elapsed);
        /// <summary>
        /// Set this before disposal; if it is left null, the elapsed time is dropped silently.
        /// </summary>
        public LogElapsedTimeDelegate LogElapsedTime;

        private bool disposedValue = false;

        public NamedTimer(string name)
        {
            Name = name;
            this.Start();
        }

        ~NamedTimer()
        {
        }

        protected virtual void Dispose(bool disposing)
        {
            // The guard makes a second Dispose call do nothing, so the time is logged only once.
            if (!this.disposedValue)
            {
                // Logging happens only through Dispose, because the finalizer never calls
                // Dispose(false).
                if (disposing)
                { 
                    // Stop the timer
                    this.Stop();

                    // Output the timer results with its Name.
                    LogElapsedTime?.Invoke(this.Name, this.Elapsed);
                }

                this.disposedValue = true;
            }
        }
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
        }

    }
}
