// Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime.RXObject (see stubs/AutoCAD).
using System;

namespace Autodesk.AutoCAD.Runtime
{
    public abstract class RXObject : DisposableWrapper
    {
        public static RXClass GetClass(Type type) => RXClass.For(type);

        public RXClass GetRXClass() => RXClass.For(GetType());

        public virtual object Clone() => MemberwiseClone();
    }
}
