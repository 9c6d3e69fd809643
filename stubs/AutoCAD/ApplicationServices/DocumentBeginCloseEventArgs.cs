// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentBeginCloseEventArgs (see stubs/AutoCAD): a handler
// may veto the close.
using System;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public class DocumentBeginCloseEventArgs : EventArgs
    {
        internal bool Vetoed { get; private set; }

        public void Veto() => Vetoed = true;
    }
}
