// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContextCollection (see stubs/AutoCAD): the contexts of
// one kind a drawing knows, told apart by name.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectContextCollection : IEnumerable<ObjectContext>
    {
        private readonly List<ObjectContext> contexts = new List<ObjectContext>();

        public void AddContext(ObjectContext context)
        {
            if (HasContext(context.Name)) return;
            contexts.Add(context);
        }

        public bool HasContext(string name) => contexts.Exists(c => c.Name == name);

        public IEnumerator<ObjectContext> GetEnumerator() => contexts.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
