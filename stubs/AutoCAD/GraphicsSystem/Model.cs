// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsSystem.Model (see stubs/AutoCAD): plain, no renderer.
using System;

namespace Autodesk.AutoCAD.GraphicsSystem
{
    public class Model : IDisposable
    {
        internal Model() { }

        public void Dispose() { }
    }
}
