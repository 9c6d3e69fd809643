// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.ShapeCollection (see stubs/Civil3D): the shapes the running
// subassembly adds at this station, each bounded by its links.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Civil.DatabaseServices
{
    public class ShapeCollection : IEnumerable<Shape>
    {
        private readonly List<Shape> shapes = new List<Shape>();

        public int Count => shapes.Count;
        public Shape this[int index] => shapes[index];

        public Shape Add(Link[] links, string code) => Add(links, new[] { code });

        public Shape Add(Link[] links, string[] codes)
        {
            if (links.Length == 0 || links.Any(l => l == null)) throw new ArgumentException("a shape needs its links");
            var shape = new Shape(shapes.Count, (Link[])links.Clone());
            shape.Codes.Add(codes);
            shapes.Add(shape);
            return shape;
        }

        public void Clear() => shapes.Clear();

        public IEnumerator<Shape> GetEnumerator() => shapes.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
