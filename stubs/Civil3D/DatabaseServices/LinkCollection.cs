// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.LinkCollection (see stubs/Civil3D): the links the running
// subassembly adds at this station, each through two or more of its points.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Civil.DatabaseServices
{
    public class LinkCollection : IEnumerable<Link>
    {
        private readonly List<Link> links = new List<Link>();

        public int Count => links.Count;
        public Link this[int index] => links[index];

        public Link Add(IPoint point1, IPoint point2) => Add(new[] { point1, point2 }, (string[])null);
        public Link Add(IPoint point1, IPoint point2, string code) => Add(new[] { point1, point2 }, new[] { code });
        public Link Add(IPoint point1, IPoint point2, string[] codes) => Add(new[] { point1, point2 }, codes);
        public Link Add(Point[] points) => Add(points.Cast<IPoint>().ToArray(), (string[])null);
        public Link Add(Point[] points, string code) => Add(points.Cast<IPoint>().ToArray(), new[] { code });
        public Link Add(IPoint[] points, string code) => Add(points, new[] { code });

        public Link Add(IPoint[] points, string[] codes)
        {
            if (points.Length < 2 || points.Any(p => p == null)) throw new ArgumentException("a link needs two or more points");
            var link = new Link(links.Count, (IPoint[])points.Clone());
            link.Codes.Add(codes);
            links.Add(link);
            return link;
        }

        public void Clear() => links.Clear();

        public IEnumerator<Link> GetEnumerator() => links.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
