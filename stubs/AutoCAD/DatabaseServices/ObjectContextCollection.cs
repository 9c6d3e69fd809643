// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContextCollection (see stubs/AutoCAD): the contexts of
// one kind a drawing knows, told apart by name (a context already there is not added twice).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectContextCollection : IEnumerable<ObjectContext>
    {
        private readonly List<ObjectContext> contexts = new List<ObjectContext>();

        internal ObjectContextCollection(string name)
        {
            Name = name;
        }

        public string Name { get; }

        /// <summary>The current context: for annotation scales the one CANNOSCALE names, else the first.</summary>
        public ObjectContext CurrentContext
        {
            get
            {
                try
                {
                    return GetContext(Convert.ToString(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("CANNOSCALE"))) ?? contexts.FirstOrDefault();
                }
                catch (Runtime.Exception)
                {
                    return contexts.FirstOrDefault();
                }
            }
        }

        public bool HasContext(string contextName) => contexts.Any(c => string.Equals(c.Name, contextName, StringComparison.OrdinalIgnoreCase));

        public void AddContext(ObjectContext context)
        {
            if (HasContext(context.Name)) return;
            contexts.Add(context);
        }

        public ObjectContext GetContext(string contextName) =>
            contexts.FirstOrDefault(c => string.Equals(c.Name, contextName, StringComparison.OrdinalIgnoreCase));

        public IEnumerator<ObjectContext> GetEnumerator() => contexts.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
