// Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime.DisposableWrapper (see stubs/AutoCAD): managed objects hold no native memory here.
using System;

namespace Autodesk.AutoCAD.Runtime
{
    public abstract class DisposableWrapper : IDisposable
    {
        public bool IsDisposed { get; private set; }

        public void Dispose()
        {
            Dispose(true);
            IsDisposed = true;
        }

        protected virtual void Dispose(bool disposing) { }
    }
}
