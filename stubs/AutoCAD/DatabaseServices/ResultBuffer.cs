// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ResultBuffer (see stubs/AutoCAD): a list of TypedValues.
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class ResultBuffer : DisposableWrapper, IEnumerable
    {
        private readonly List<TypedValue> values = new List<TypedValue>();

        public ResultBuffer() { }

        public ResultBuffer(params TypedValue[] values)
        {
            this.values.AddRange(values);
        }

        public void Add(TypedValue value) => values.Add(value);
        public void Add(object value) => values.Add((TypedValue)value);

        public TypedValue[] AsArray() => values.ToArray();

        /// <summary>foreach (var v in buffer) gives TypedValues.</summary>
        public ResultBufferEnumerator GetEnumerator() => new ResultBufferEnumerator(values);

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
