// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.PartFamily (see stubs/Civil3D): a family of a parts list (pipes or
// structures) with its part type and sizes (the PartSize objects that name it). In the drawing file:
//   <PartFamily name="Concentric Manhole" partsList="70" domain="Structure" partType="Junction" description="Concentric Manhole" />
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class PartFamily : Entity
    {
        internal string PartsList { get; set; } = "";
        public string Description { get; set; } = "";
        public DomainType Domain { get; set; } = DomainType.Structure;
        public PartType PartType { get; set; }

        private ObjectId[] Sizes() => Refs.ModelSpace<PartSize>(Database).Where(s => s.Family == Handle.ToString()).Select(s => s.ObjectId).ToArray();

        public int PartSizeCount => Sizes().Length;

        /// <summary>The id of the index-th size.</summary>
        public ObjectId this[int index] => Sizes()[index];

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("partsList", PartsList);
            filer.Write("domain", Domain.ToString());
            filer.Write("partType", PartType.ToString());
            filer.Write("description", Description);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            PartsList = filer.ReadString("partsList", "");
            Domain = filer.ReadEnum("domain", DomainType.Structure);
            PartType = filer.ReadEnum("partType", PartType.Undefined);
            Description = filer.ReadString("description", Name);
        }
    }
}
