// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContextCollection (see stubs/AutoCAD): contexts by name.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectContextCollection : IEnumerable
    {
        private readonly List<ObjectContext> contexts = new List<ObjectContext>();

        internal ObjectContextCollection(string name)
        {
            Name = name;
        }

        public string Name { get; }

        public bool HasContext(string contextName) => contexts.Any(c => string.Equals(c.Name, contextName, StringComparison.OrdinalIgnoreCase));

        public void AddContext(ObjectContext context)
        {
            if (HasContext(context.Name)) throw new Runtime.Exception(ErrorStatus.DuplicateKey, context.Name);
            contexts.Add(context);
        }

        public ObjectContext GetContext(string contextName) =>
            contexts.FirstOrDefault(c => string.Equals(c.Name, contextName, StringComparison.OrdinalIgnoreCase));

        public IEnumerator GetEnumerator() => contexts.GetEnumerator();
    }
}
