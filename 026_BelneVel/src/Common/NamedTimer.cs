/*
 * Times a named block of work: the constructor starts the stopwatch, and disposing stops it and
 * passes the name and elapsed time to LogElapsedTime, if one is set, so it fits a using block.
 */
using System;
using System.Diagnostics;

namespace Common{
    public class NamedTimer : Stopwatch, IDisposable{

        public LogElapsedTimeDelegate LogElapsedTime;

        private string Name{get; set;}

        private bool disposedValue = false;

        public NamedTimer(string name) {
            Name = name;
            Start();
        }

        ~NamedTimer(){
            
        }

        protected virtual void Dispose(bool disposing) {
            // After the first dispose, later calls do nothing, so the time is reported at most
            // once.
            if (!disposedValue) {
                if (disposing) {
                    Stop();
                    LogElapsedTime?.Invoke(Name, Elapsed);
                }
                disposedValue = true;
            }
        }

        public void Dispose() {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
        }
    }
}
