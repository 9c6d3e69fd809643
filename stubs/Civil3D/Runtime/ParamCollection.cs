// The stand-in's own (see stubs/Civil3D): the common part of the Param*Collection classes. Names are case-sensitive; Add
// on a name already there replaces its value (display name and access stay), as the subassemblies expect when they write
// their outputs back; Value of a missing name throws (an AutoCAD runtime exception, which the subassemblies catch to fall
// back on their defaults).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Civil.Runtime
{
    public abstract class ParamCollection<TParam, TValue> : IEnumerable<TParam> where TParam : Param<TValue>
    {
        private readonly List<TParam> items = new List<TParam>();

        protected TParam Put(TParam param)
        {
            TParam old = items.FirstOrDefault(p => p.Name == param.Name);
            if (old == null)
            {
                items.Add(param);
                return param;
            }
            old.Value = param.Value;
            return old;
        }

        public int Count => items.Count;

        public TParam this[int index] => items[index];

        public TParam this[string name] => items.FirstOrDefault(p => p.Name == name) ??
                                             throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.KeyNotFound, "no parameter named " + name);

        public bool Contains(string name) => items.Any(p => p.Name == name);

        public TValue Value(string name) => this[name].Value;

        public void Clear() => items.Clear();

        public IEnumerator<TParam> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
