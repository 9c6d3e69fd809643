// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SectionSource (see stubs/Civil3D): one thing a sample line group can
// sample (here a TIN surface); whether it is sampled and its section style are kept by the group.
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    public class SectionSource
    {
        private readonly SampleLineGroup group;
        private readonly string key;

        internal SectionSource(SampleLineGroup group, TinSurface surface)
        {
            this.group = group;
            key = surface.Handle.ToString();
            SourceId = surface.ObjectId;
            SourceName = surface.Name;
        }

        public ObjectId SourceId { get; }
        public string SourceName { get; }
        public SectionSourceType SourceType => SectionSourceType.TinSurface;

        public bool IsSampled
        {
            get => group.Sources.TryGetValue(key, out var s) && s.Key;
            set => group.Sources[key] = new System.Collections.Generic.KeyValuePair<bool, string>(value, StyleId.IsNull ? "" : StyleId.Handle.ToString());
        }

        public ObjectId StyleId
        {
            get => group.Sources.TryGetValue(key, out var s) ? Refs.Find(group.Database, s.Value) : ObjectId.Null;
            set => group.Sources[key] = new System.Collections.Generic.KeyValuePair<bool, string>(IsSampled, value.IsNull ? "" : value.Handle.ToString());
        }
    }
}
