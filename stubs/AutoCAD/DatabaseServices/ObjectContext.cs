// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContext (see stubs/AutoCAD): a context objects can be
// shown in (an annotation scale). The stand-in keeps contexts outside the drawing: their identifier opens no object.
using System;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class ObjectContext
    {
        public string Name { get; set; } = "";

        public IntPtr UniqueIdentifier { get; internal set; }
    }
}
